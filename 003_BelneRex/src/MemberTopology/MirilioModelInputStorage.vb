' Reads, writes, copies and checks a JSON sidecar that sits next to a model file and holds, per
' variant, member input records, topology operations and node inputs. LoadDocument finds the
' sidecar with GetSidecarPath and deserializes it. It then migrates older format versions step by
' step up to MaxFormatVersion and runs normalization followed by validation. SaveDocument runs the
' same normalize-then-validate pair on a clone before writing. Normalization trims text and
' rewrites case-insensitive spellings to exact ones, and validation depends on that by comparing
' kinds and ports ordinally, so the two must run in that order. The Clone helpers make deep copies
' that drop null list entries, and ToTopologyModel builds an ImportBatch from one variant.
Imports System.IO
Imports System.Text.Json
Imports BelneRex

Namespace MemberTopology
    ''' <summary>
    ''' Sidecar JSON serializer/deserializer and validator for the MIRILIO input model.
    ''' </summary>
    Friend NotInheritable Class MirilioModelInputStorage
        ''' <summary>
        ''' Highest format version LoadDocument accepts; SaveDocument stamps every document it
        ''' writes with this value, so saved files are in this layout whatever version they were
        ''' loaded from.
        ''' </summary>
        Public Const MaxFormatVersion As Integer = 3
        Public Const MergeKind As String = "merge"
        Public Const SplitEqualKind As String = "splitEqual"
        Public Const MoveConnectionKind As String = "moveConnection"
        Public Const StartKind As String = "start"
        Public Const EndKind As String = "end"

        ''' <summary>
        ''' Reading is lenient: property names match regardless of case and JSON comments are
        ''' skipped, so hand-edited sidecars with other casing or with comments still deserialize.
        ''' </summary>
        Private Shared ReadOnly MirilioSidecarLoadOptions As JsonSerializerOptions =
            New JsonSerializerOptions With {
                .PropertyNameCaseInsensitive = True,
                .ReadCommentHandling = JsonCommentHandling.Skip
            }

        ''' <summary>
        ''' Writing uses camelCase names and indented output and leaves out null properties, so a
        ''' transform whose MoveConnection is Nothing is written without that property; the
        ''' case-insensitive load options map the camelCase names back onto the properties.
        ''' </summary>
        Private Shared ReadOnly MirilioSidecarWriteOptions As JsonSerializerOptions =
            New JsonSerializerOptions With {
                .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
                .WriteIndented = True,
                .DefaultIgnoreCondition = Serialization.JsonIgnoreCondition.WhenWritingNull
            }

        ''' <summary>
        ''' Swaps the model path's extension for the aCZ() resource string; a blank model path
        ''' yields c() instead, and each caller checks the result with IsNullOrWhiteSpace before
        ''' touching the file system.
        ''' </summary>
        Public Shared Function GetSidecarPath(bmfPath As String) As String
            If String.IsNullOrWhiteSpace(bmfPath) Then Return Resources2.ResourceStrings.c()
            Return Path.ChangeExtension(bmfPath, Resources2.ResourceStrings.aCZ())
        End Function

        ''' <summary>
        ''' Turns an arbitrary selected item into display text: Nothing, or text that is blank after
        ''' Convert.ToString and Trim, gives aCz(); anything else is trimmed and inserted into the
        ''' acA() format.
        ''' </summary>
        Public Shared Function NormalizeText(selectedItem As Object) As String
            If selectedItem Is Nothing Then Return Resources2.ResourceStrings.aCz()

            Dim selectedKey = Convert.ToString(selectedItem).Trim()
            If String.IsNullOrWhiteSpace(selectedKey) Then Return Resources2.ResourceStrings.aCz()
            Return String.Format(Resources2.ResourceStrings.acA(), selectedKey)
        End Function

        ''' <summary>
        ''' Reports the outcome through a status rather than a return or throw per case: Missing
        ''' when there is no file, UnsupportedVersion when the file is newer than MaxFormatVersion,
        ''' Malformed for any other read, parse or validation failure, and Loaded with a migrated,
        ''' normalized and validated Document otherwise. SidecarPath is set in every case, and the
        ''' status is the value SaveDocument and CopyDocument take as loadStatus.
        ''' </summary>
        Public Shared Function LoadDocument(bmfPath As String) As LoadResult
            Dim sidecarPath = GetSidecarPath(bmfPath)
            Dim result As New LoadResult With {
                .SidecarPath = sidecarPath
            }

            ' A missing file has its own status, distinct from Malformed, and no ErrorMessage is
            ' set for it.
            If String.IsNullOrWhiteSpace(sidecarPath) OrElse Not File.Exists(sidecarPath) Then
                result.Status = MirilioModelInputLoadStatus.Missing
                Return result
            End If

            Try
                Dim document = JsonSerializer.Deserialize(Of MirilioModelInputDocument)(File.ReadAllText(sidecarPath), MirilioSidecarLoadOptions)
                ' A JSON literal null deserializes to Nothing; that, and a version of 0 or below,
                ' are reported as Malformed rather than as any known version.
                If document Is Nothing OrElse document.FormatVersion <= 0 Then
                    result.Status = MirilioModelInputLoadStatus.Malformed
                    result.ErrorMessage = Resources2.ResourceStrings.aca()
                    Return result
                End If

                ' A version above MaxFormatVersion gets its own status so that SaveDocument
                ' refuses to overwrite it unless preserveExistingFile is set; for example version
                ' 4 is reported with both 4 and 3 passed to the acB() message.
                If document.FormatVersion > MaxFormatVersion Then
                    result.Status = MirilioModelInputLoadStatus.UnsupportedVersion
                    result.ErrorMessage = String.Format(
                        Resources2.ResourceStrings.acB(),
                        document.FormatVersion,
                        MaxFormatVersion)
                    Return result
                End If

                If document.FormatVersion <> 1 AndAlso document.FormatVersion <> 2 AndAlso document.FormatVersion <> 3 Then
                    result.Status = MirilioModelInputLoadStatus.Malformed
                    result.ErrorMessage = String.Format(Resources2.ResourceStrings.acb(), document.FormatVersion)
                    Return result
                End If

                ' The migrations run as a chain: the version 1 step sets FormatVersion to 2, so
                ' the next If also fires and a version 1 file passes through both steps in order,
                ' ending at 3 before normalization.
                If document.FormatVersion = 1 Then
                    MigrateLegacyMirilioModelInputDocumentToMemberInputModel(document)
                End If

                If document.FormatVersion = 2 Then
                    MigrateMirilioModelInputDocumentV2ToV3(document)
                End If

                ' Normalization must come before validation, because validation compares operation
                ' kinds and endpoint ports ordinally against the exact spellings that
                ' normalization produces.
                NormalizeMirilioModelInputDocument(document)
                Dim validationError = ValidateMirilioModelInputDocument(document)
                If Not String.IsNullOrWhiteSpace(validationError) Then
                    result.Status = MirilioModelInputLoadStatus.Malformed
                    result.ErrorMessage = validationError
                    Return result
                End If

                result.Document = document
                result.Status = MirilioModelInputLoadStatus.Loaded
                Return result
            Catch ex As Exception
                result.Status = MirilioModelInputLoadStatus.Malformed
                result.ErrorMessage = ex.Message
                Return result
            End Try
        End Function

        ''' <summary>
        ''' Upgrades version 1 to 2 by giving each non-null variant new, empty TopologyOperations
        ''' and TopologyNodeInputs lists, discarding whatever those properties held; Members are
        ''' kept as read.
        ''' </summary>
        Private Shared Sub MigrateLegacyMirilioModelInputDocumentToMemberInputModel(document As MirilioModelInputDocument)
            If document.Variants IsNot Nothing Then
                For Each modelVariant In document.Variants.Values
                    If modelVariant Is Nothing Then Continue For
                    modelVariant.TopologyOperations = New List(Of TopologyOperation)()
                    modelVariant.TopologyNodeInputs = New List(Of NodeInput)()
                Next
            End If

            document.FormatVersion = 2
        End Sub

        ''' <summary>
        ''' Upgrades version 2 to 3 by resetting, on each non-null transform of each operation,
        ''' Participants to an empty list and MoveConnection to Nothing; null variants, operations
        ''' and transform lists are passed over. An operation of the ao() kind read from version 2
        ''' would then have no participants and fail the two-participant rule in validation.
        ''' </summary>
        Private Shared Sub MigrateMirilioModelInputDocumentV2ToV3(document As MirilioModelInputDocument)
            If document.Variants IsNot Nothing Then
                For Each modelVariant In document.Variants.Values
                    For Each operation In If(modelVariant?.TopologyOperations, Enumerable.Empty(Of TopologyOperation)())
                        For Each transform In If(operation?.Transforms, Enumerable.Empty(Of SymmetryTransform)())
                            If transform Is Nothing Then Continue For
                            transform.Participants = New List(Of MemberNode)()
                            transform.MoveConnection = Nothing
                        Next
                    Next
                Next
            End If

            document.FormatVersion = 3
        End Sub

        ''' <summary>
        ''' Writes the document in the newest format version and returns the backup path when an
        ''' unreadable existing file was copied aside first, or Nothing otherwise. The caller's
        ''' document is not modified: a clone is normalized and validated, and a validation failure
        ''' throws InvalidOperationException before any file is touched.
        ''' </summary>
        Public Shared Function SaveDocument(
                bmfPath As String,
                document As MirilioModelInputDocument,
                loadStatus As MirilioModelInputLoadStatus,
                Optional preserveExistingFile As Boolean = False) As String
            Dim sidecarPath = GetSidecarPath(bmfPath)
            If String.IsNullOrWhiteSpace(sidecarPath) Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.acC())
            End If

            If document Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.acc())

            Dim normalizedDocument = CloneDocument(document)
            ' Forcing the version before normalizing keeps a document that still carries an older
            ' number from being saved under it; its content is relabelled, not migrated.
            normalizedDocument.FormatVersion = MaxFormatVersion
            NormalizeMirilioModelInputDocument(normalizedDocument)

            Dim validationError = ValidateMirilioModelInputDocument(normalizedDocument)
            If Not String.IsNullOrWhiteSpace(validationError) Then Throw New InvalidOperationException(validationError)

            ' An existing file whose last load ended Malformed or UnsupportedVersion was never
            ' read into this document, so overwriting it would lose data the program never saw;
            ' that overwrite needs preserveExistingFile set to True. With Missing or Loaded, an
            ' existing file is replaced without a backup.
            Dim replacesExisting = File.Exists(sidecarPath) AndAlso (loadStatus = MirilioModelInputLoadStatus.Malformed OrElse loadStatus = MirilioModelInputLoadStatus.UnsupportedVersion)
            If replacesExisting AndAlso Not preserveExistingFile Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.acD())
            End If

            Dim backupPath As String = Nothing
            ' The backup is made before serializing and writing, so if the write fails the
            ' unreadable original still has a copy.
            If replacesExisting Then backupPath = CreateMirilioModelInputBackup(sidecarPath)

            Dim json = JsonSerializer.Serialize(normalizedDocument, MirilioSidecarWriteOptions)
            KeyCabinet.AtomicFileWriter.WriteAllText(sidecarPath, json)
            Return backupPath
        End Function

        ''' <summary>
        ''' Copies the sidecar beside a model that is saved under a new path.
        ''' </summary>
        Public Shared Function CopyDocument(
                sourceBmfPath As String,
                destinationBmfPath As String,
                Optional loadStatus As MirilioModelInputLoadStatus = MirilioModelInputLoadStatus.Missing,
                Optional preserveExistingFile As Boolean = False) As Boolean
            Dim sourceSidecarPath = GetSidecarPath(sourceBmfPath)
            Dim destinationSidecarPath = GetSidecarPath(destinationBmfPath)
            ' Returns False and copies nothing when either model path is blank or the source model
            ' has no sidecar.
            If String.IsNullOrWhiteSpace(sourceSidecarPath) OrElse String.IsNullOrWhiteSpace(destinationSidecarPath) OrElse Not File.Exists(sourceSidecarPath) Then Return False

            ' Saving a model onto its own sidecar, with full paths compared ignoring case so two
            ' spellings differing only in letter case match, reports success without copying.
            If String.Equals(Path.GetFullPath(sourceSidecarPath), Path.GetFullPath(destinationSidecarPath), StringComparison.OrdinalIgnoreCase) Then Return True

            ' Same guard as SaveDocument, applied to the destination: overwriting a destination
            ' sidecar that could not be read requires preserveExistingFile and makes a backup
            ' first, and the default loadStatus of Missing skips the guard.
            Dim replacesExistingCopy = File.Exists(destinationSidecarPath) AndAlso
                (loadStatus = MirilioModelInputLoadStatus.Malformed OrElse loadStatus = MirilioModelInputLoadStatus.UnsupportedVersion)
            If replacesExistingCopy AndAlso Not preserveExistingFile Then Throw New InvalidOperationException(Resources2.ResourceStrings.acD())

            ' Unlike SaveDocument, the backup path is not handed back; the caller only gets True.
            If replacesExistingCopy Then CreateMirilioModelInputBackup(destinationSidecarPath)
            KeyCabinet.AtomicFileWriter.Copy(sourceSidecarPath, destinationSidecarPath)
            Return True
        End Function

        ''' <summary>
        ''' Makes a deep copy of a document; Nothing in gives a document at MaxFormatVersion with
        ''' nothing added. Variants with blank keys are dropped, a key the clone already holds is
        ''' skipped so only the first is kept, and null variant values become fresh variants through
        ''' CloneVariant.
        ''' </summary>
        Public Shared Function CloneDocument(document As MirilioModelInputDocument) As MirilioModelInputDocument
            ' The fallback to MaxFormatVersion is taken both when document is Nothing, where the
            ' comparison yields Nothing, and when the version is 0 or negative.
            Dim cloned As New MirilioModelInputDocument With {
                .FormatVersion = If(document?.FormatVersion > 0, document.FormatVersion, MaxFormatVersion)
            }

            If document?.Variants Is Nothing Then Return cloned

            For Each variantEntry In document.Variants
                If String.IsNullOrWhiteSpace(variantEntry.Key) Then Continue For
                If cloned.Variants.ContainsKey(variantEntry.Key) Then Continue For

                cloned.Variants.Add(variantEntry.Key, CloneVariant(variantEntry.Value))
            Next

            Return cloned
        End Function

        ''' <summary>
        ''' Deep-copies the member, operation and node input lists of a variant, skipping null
        ''' entries in each; a Nothing variant yields a fresh variant with nothing added.
        ''' </summary>
        Public Shared Function CloneVariant(modelVariant As MirilioModelInputVariant) As MirilioModelInputVariant
            Dim cloned As New MirilioModelInputVariant()

            For Each memberInput In If(modelVariant?.Members, Enumerable.Empty(Of MirilioMemberInputRecord)())
                If memberInput Is Nothing Then Continue For
                cloned.Members.Add(CloneMemberRecord(memberInput))
            Next

            For Each operation In If(modelVariant?.TopologyOperations, Enumerable.Empty(Of TopologyOperation)())
                If operation Is Nothing Then Continue For
                cloned.TopologyOperations.Add(CloneOperation(operation))
            Next

            For Each nodeInputRecord In If(modelVariant?.TopologyNodeInputs, Enumerable.Empty(Of NodeInput)())
                If nodeInputRecord Is Nothing Then Continue For
                cloned.TopologyNodeInputs.Add(CloneNodeInput(nodeInputRecord))
            Next

            Return cloned
        End Function

        ''' <summary>
        ''' Builds an ImportBatch from one variant's operations and node inputs, deep-copied so
        ''' later edits to the batch do not reach the variant; Members are not carried over.
        ''' </summary>
        Public Shared Function ToTopologyModel(modelVariant As MirilioModelInputVariant) As ImportBatch
            Dim topologyInput As New ImportBatch()

            For Each operation In If(modelVariant?.TopologyOperations, Enumerable.Empty(Of TopologyOperation)())
                If operation Is Nothing Then Continue For
                topologyInput.Operations.Add(CloneOperation(operation))
            Next

            For Each nodeInputRecord In If(modelVariant?.TopologyNodeInputs, Enumerable.Empty(Of NodeInput)())
                If nodeInputRecord Is Nothing Then Continue For
                topologyInput.NodeInputs.Add(CloneNodeInput(nodeInputRecord))
            Next

            Return topologyInput
        End Function

        ''' <summary>
        ''' Deep-copies an ImportBatch with the same null-skipping rules as ToTopologyModel.
        ''' </summary>
        Public Shared Function CloneTopologyModel(topologyInput As ImportBatch) As ImportBatch
            Dim cloned As New ImportBatch()

            For Each operation In If(topologyInput?.Operations, Enumerable.Empty(Of TopologyOperation)())
                If operation Is Nothing Then Continue For
                cloned.Operations.Add(CloneOperation(operation))
            Next

            For Each nodeInputRecord In If(topologyInput?.NodeInputs, Enumerable.Empty(Of NodeInput)())
                If nodeInputRecord Is Nothing Then Continue For
                cloned.NodeInputs.Add(CloneNodeInput(nodeInputRecord))
            Next

            Return cloned
        End Function

        ''' <summary>
        ''' Copies Kind and OperationGroupID as they are and deep-copies each non-null transform;
        ''' Nothing in gives Nothing out.
        ''' </summary>
        Public Shared Function CloneOperation(operation As TopologyOperation) As TopologyOperation
            If operation Is Nothing Then Return Nothing

            Dim cloned As New TopologyOperation With {
                .Kind = operation.Kind,
                .OperationGroupID = operation.OperationGroupID
            }

            For Each transform In If(operation.Transforms, Enumerable.Empty(Of SymmetryTransform)())
                If transform Is Nothing Then Continue For
                cloned.Transforms.Add(CloneTransform(transform))
            Next

            Return cloned
        End Function

        ''' <summary>
        ''' Copies the lane and group IDs, the optional MoveConnection and the three endpoint lists
        ''' node by node, so the clone shares no MemberNode with the original; null endpoints are
        ''' dropped.
        ''' </summary>
        Public Shared Function CloneTransform(transform As SymmetryTransform) As SymmetryTransform
            If transform Is Nothing Then Return Nothing

            Dim cloned As New SymmetryTransform With {
                .SymmetryLane = transform.SymmetryLane,
                .SymmetryGroupID = transform.SymmetryGroupID,
                .MoveConnection = CloneOffset(transform.MoveConnection)
            }

            For Each source In If(transform.Sources, Enumerable.Empty(Of MemberNode)())
                If source Is Nothing Then Continue For
                cloned.Sources.Add(CloneNodeRef(source))
            Next

            For Each result In If(transform.Results, Enumerable.Empty(Of MemberNode)())
                If result Is Nothing Then Continue For
                cloned.Results.Add(CloneNodeRef(result))
            Next

            For Each participant In If(transform.Participants, Enumerable.Empty(Of MemberNode)())
                If participant Is Nothing Then Continue For
                cloned.Participants.Add(CloneNodeRef(participant))
            Next

            Return cloned
        End Function

        ''' <summary>
        ''' Returns a new offset carrying only the millimetre value, or Nothing when there is none,
        ''' so a clone of a merge or split transform keeps the absent offset validation requires.
        ''' </summary>
        Public Shared Function CloneOffset(moveConnection As ConnectionOffset) As ConnectionOffset
            If moveConnection Is Nothing Then Return Nothing

            Return New ConnectionOffset With {
                .AbsoluteOffsetFromOriginalMillimeters = moveConnection.AbsoluteOffsetFromOriginalMillimeters
            }
        End Function

        Public Shared Function CloneNodeRef(endpoint As MemberNode) As MemberNode
            If endpoint Is Nothing Then Return Nothing

            Return New MemberNode With {
                .NodeID = endpoint.NodeID,
                .PanelID = endpoint.PanelID,
                .MemberNum = endpoint.MemberNum,
                .Name = endpoint.Name,
                .EndpointPort = endpoint.EndpointPort
            }
        End Function

        ''' <summary>
        ''' The nested Inputs record is copied through CloneMemberRecord, so a node input with no
        ''' Inputs is cloned with Inputs still Nothing.
        ''' </summary>
        Public Shared Function CloneNodeInput(nodeInputRecord As NodeInput) As NodeInput
            If nodeInputRecord Is Nothing Then Return Nothing

            Return New NodeInput With {
                .NodeID = nodeInputRecord.NodeID,
                .Inputs = CloneMemberRecord(nodeInputRecord.Inputs)
            }
        End Function

        ''' <summary>
        ''' Produces a new random GUID as text, formatted with the gV() format string.
        ''' </summary>
        Public Shared Function NewGuidText() As String
            Return Guid.NewGuid().ToString(Resources2.ResourceStrings.gV())
        End Function

        ''' <summary>
        ''' Copies field by field every value that MembersEquivalent compares, so a clone of a
        ''' non-null record is always equivalent to its source.
        ''' </summary>
        Public Shared Function CloneMemberRecord(memberInput As MirilioMemberInputRecord) As MirilioMemberInputRecord
            If memberInput Is Nothing Then Return Nothing

            Return New MirilioMemberInputRecord With {
                .PanelID = memberInput.PanelID,
                .MemberNum = memberInput.MemberNum,
                .FlangeDirection = memberInput.FlangeDirection,
                .SectionSize = memberInput.SectionSize,
                .AngleType = memberInput.AngleType,
                .IsAutoStartThicknessOffsetEnabled = memberInput.IsAutoStartThicknessOffsetEnabled,
                .StartThicknessOffset = memberInput.StartThicknessOffset,
                .IsAutoEndThicknessOffsetEnabled = memberInput.IsAutoEndThicknessOffsetEnabled,
                .EndThicknessOffset = memberInput.EndThicknessOffset,
                .IsAutoAxisStartOffsetEnabled = memberInput.IsAutoAxisStartOffsetEnabled,
                .AxisStartOffset = memberInput.AxisStartOffset,
                .IsAutoAxisEndOffsetEnabled = memberInput.IsAutoAxisEndOffsetEnabled,
                .AxisEndOffset = memberInput.AxisEndOffset,
                .IsBackmarkEnabled = memberInput.IsBackmarkEnabled,
                .IsFlangeABSwapped = memberInput.IsFlangeABSwapped,
                .IsHorizontalFlangeDown = memberInput.IsHorizontalFlangeDown,
                .IsHorizontalFlangeDownUserDefined = memberInput.IsHorizontalFlangeDownUserDefined,
                .IsHiddenInViewer = memberInput.IsHiddenInViewer
            }
        End Function

        ''' <summary>
        ''' Decides whether a member record and a node's stored Inputs describe the same member
        ''' settings. The five text fields compare ignoring case with Nothing replaced by c(), so
        ''' 'P1' equals 'p1'; the remaining values use Nullable.Equals, where a missing value never
        ''' equals a present one, even False or 0.
        ''' </summary>
        Friend Shared Function MembersEquivalent(
                leftMemberInput As MirilioMemberInputRecord,
                rightMemberInput As MirilioMemberInputRecord) As Boolean
            ' Two Nothing records count as equivalent; exactly one Nothing does not.
            If leftMemberInput Is Nothing OrElse rightMemberInput Is Nothing Then
                Return leftMemberInput Is rightMemberInput
            End If

            Return String.Equals(
                   If(leftMemberInput.PanelID, Resources2.ResourceStrings.c()),
                   If(rightMemberInput.PanelID, Resources2.ResourceStrings.c()),
                   StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(
                       If(leftMemberInput.MemberNum, Resources2.ResourceStrings.c()),
                       If(rightMemberInput.MemberNum, Resources2.ResourceStrings.c()),
                       StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(
                       If(leftMemberInput.FlangeDirection, Resources2.ResourceStrings.c()),
                       If(rightMemberInput.FlangeDirection, Resources2.ResourceStrings.c()),
                       StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(
                       If(leftMemberInput.SectionSize, Resources2.ResourceStrings.c()),
                       If(rightMemberInput.SectionSize, Resources2.ResourceStrings.c()),
                       StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(
                       If(leftMemberInput.AngleType, Resources2.ResourceStrings.c()),
                       If(rightMemberInput.AngleType, Resources2.ResourceStrings.c()),
                       StringComparison.OrdinalIgnoreCase) AndAlso
                   Nullable.Equals(leftMemberInput.IsAutoStartThicknessOffsetEnabled, rightMemberInput.IsAutoStartThicknessOffsetEnabled) AndAlso
                   Nullable.Equals(leftMemberInput.StartThicknessOffset, rightMemberInput.StartThicknessOffset) AndAlso
                   Nullable.Equals(leftMemberInput.IsAutoEndThicknessOffsetEnabled, rightMemberInput.IsAutoEndThicknessOffsetEnabled) AndAlso
                   Nullable.Equals(leftMemberInput.EndThicknessOffset, rightMemberInput.EndThicknessOffset) AndAlso
                   Nullable.Equals(leftMemberInput.IsAutoAxisStartOffsetEnabled, rightMemberInput.IsAutoAxisStartOffsetEnabled) AndAlso
                   Nullable.Equals(leftMemberInput.AxisStartOffset, rightMemberInput.AxisStartOffset) AndAlso
                   Nullable.Equals(leftMemberInput.IsAutoAxisEndOffsetEnabled, rightMemberInput.IsAutoAxisEndOffsetEnabled) AndAlso
                   Nullable.Equals(leftMemberInput.AxisEndOffset, rightMemberInput.AxisEndOffset) AndAlso
                   Nullable.Equals(leftMemberInput.IsBackmarkEnabled, rightMemberInput.IsBackmarkEnabled) AndAlso
                   Nullable.Equals(leftMemberInput.IsFlangeABSwapped, rightMemberInput.IsFlangeABSwapped) AndAlso
                   Nullable.Equals(leftMemberInput.IsHorizontalFlangeDown, rightMemberInput.IsHorizontalFlangeDown) AndAlso
                   Nullable.Equals(leftMemberInput.IsHorizontalFlangeDownUserDefined, rightMemberInput.IsHorizontalFlangeDownUserDefined) AndAlso
                   Nullable.Equals(leftMemberInput.IsHiddenInViewer, rightMemberInput.IsHiddenInViewer)
        End Function

        ''' <summary>
        ''' Rebuilds Variants as a case-insensitive dictionary, dropping blank keys and keeping only
        ''' the first enumerated of keys that differ just in case; for example 'Main' then 'MAIN'
        ''' leaves one variant under 'Main'. Each kept variant is normalized in place, and a null
        ''' value becomes a new variant.
        ''' </summary>
        Private Shared Sub NormalizeMirilioModelInputDocument(document As MirilioModelInputDocument)
            If document Is Nothing Then Return

            Dim normalizedVariants As New Dictionary(Of String, MirilioModelInputVariant)(StringComparer.OrdinalIgnoreCase)
            If document.Variants IsNot Nothing Then
                For Each variantEntry In document.Variants
                    If String.IsNullOrWhiteSpace(variantEntry.Key) Then Continue For
                    If normalizedVariants.ContainsKey(variantEntry.Key) Then Continue For

                    Dim modelVariant = If(variantEntry.Value, New MirilioModelInputVariant())
                    NormalizeMirilioModelInputVariant(modelVariant)
                    normalizedVariants.Add(variantEntry.Key, modelVariant)
                Next
            End If

            document.Variants = normalizedVariants
        End Sub

        ''' <summary>
        ''' Lets callers check a single variant outside load and save; it normalizes the passed
        ''' variant in place before validating, so the caller's object is changed even when
        ''' validation then throws InvalidOperationException.
        ''' </summary>
        Friend Shared Sub ValidateVariant(modelVariant As MirilioModelInputVariant)
            If modelVariant Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.acd())

            NormalizeMirilioModelInputVariant(modelVariant)
            Dim validationError = ValidateMirilioModelInputVariant(modelVariant)
            If Not String.IsNullOrWhiteSpace(validationError) Then Throw New InvalidOperationException(validationError)
        End Sub

        ''' <summary>
        ''' Brings a variant into the shape validation expects: null lists become empty, null
        ''' members are removed, and flange directions, kinds, group and lane IDs, endpoints and
        ''' node IDs are trimmed or canonicalized. Null operations, transforms and node inputs are
        ''' left where they are, so validation can report them by position.
        ''' </summary>
        Private Shared Sub NormalizeMirilioModelInputVariant(modelVariant As MirilioModelInputVariant)
            If modelVariant.Members Is Nothing Then modelVariant.Members = New List(Of MirilioMemberInputRecord)()
            modelVariant.Members = modelVariant.Members.Where(Function(member) member IsNot Nothing).ToList()
            For Each memberInput In modelVariant.Members
                CanonicalizeMirilioMemberInputRecordDomains(memberInput)
            Next

            If modelVariant.TopologyOperations Is Nothing Then modelVariant.TopologyOperations = New List(Of TopologyOperation)()
            For Each operation In modelVariant.TopologyOperations
                If operation Is Nothing Then Continue For
                ' Kinds matching aO(), aP() or ao() in any letter case are rewritten to that exact
                ' spelling; any other kind is only trimmed and later fails the ordinal kind check
                ' in validation.
                Dim kindDomainKey = If(operation.Kind, Resources2.ResourceStrings.c()).Trim()
                If String.Equals(kindDomainKey, Resources2.ResourceStrings.aO(), StringComparison.OrdinalIgnoreCase) Then
                    operation.Kind = Resources2.ResourceStrings.aO()
                ElseIf String.Equals(kindDomainKey, Resources2.ResourceStrings.aP(), StringComparison.OrdinalIgnoreCase) Then
                    operation.Kind = Resources2.ResourceStrings.aP()
                ElseIf String.Equals(kindDomainKey, Resources2.ResourceStrings.ao(), StringComparison.OrdinalIgnoreCase) Then
                    operation.Kind = Resources2.ResourceStrings.ao()
                Else
                    operation.Kind = kindDomainKey
                End If

                operation.OperationGroupID = If(operation.OperationGroupID, Resources2.ResourceStrings.c()).Trim()
                If operation.Transforms Is Nothing Then operation.Transforms = New List(Of SymmetryTransform)()
                For Each transform In operation.Transforms
                    If transform Is Nothing Then Continue For
                    transform.SymmetryLane = If(transform.SymmetryLane, Resources2.ResourceStrings.c()).Trim()
                    transform.SymmetryGroupID = If(transform.SymmetryGroupID, Resources2.ResourceStrings.c()).Trim()
                    If transform.Sources Is Nothing Then transform.Sources = New List(Of MemberNode)()
                    If transform.Results Is Nothing Then transform.Results = New List(Of MemberNode)()
                    If transform.Participants Is Nothing Then transform.Participants = New List(Of MemberNode)()

                    ' Endpoints from all three lists are canonicalized in one pass; null entries
                    ' reach the helper, which returns at once, so they stay in the lists.
                    For Each endpoint In transform.Sources.Concat(transform.Results).Concat(transform.Participants)
                        CanonicalizeMirilioTopologyEndpointDomains(endpoint)
                    Next
                Next
            Next

            ' Node IDs are trimmed and member canonicalization is applied to Inputs when present;
            ' a node input without Inputs is kept and later rejected by validation.
            If modelVariant.TopologyNodeInputs Is Nothing Then modelVariant.TopologyNodeInputs = New List(Of NodeInput)()
            For Each nodeInputRecord In modelVariant.TopologyNodeInputs
                If nodeInputRecord Is Nothing Then Continue For
                nodeInputRecord.NodeID = If(nodeInputRecord.NodeID, Resources2.ResourceStrings.c()).Trim()
                If nodeInputRecord.Inputs IsNot Nothing Then CanonicalizeMirilioMemberInputRecordDomains(nodeInputRecord.Inputs)
            Next
        End Sub

        ''' <summary>
        ''' Rewrites a flange direction that names a member of AlreTor.Pat_IFC_Member.Flange, in any
        ''' letter case, to the enum's own spelling; blank directions and text that does not parse
        ''' are left untouched.
        ''' </summary>
        Private Shared Sub CanonicalizeMirilioMemberInputRecordDomains(
                memberInput As MirilioMemberInputRecord)
            If memberInput Is Nothing OrElse String.IsNullOrWhiteSpace(memberInput.FlangeDirection) Then Return

            ' Flange direction is an enumeration domain.
            Dim flangeDirection As AlreTor.Pat_IFC_Member.Flange
            ' IsDefined is needed because Enum.TryParse also accepts numeric text, which can give
            ' a value with no declared name; such text is left as written instead of being
            ' rewritten.
            If [Enum].TryParse(memberInput.FlangeDirection, True, flangeDirection) AndAlso
               [Enum].IsDefined(GetType(AlreTor.Pat_IFC_Member.Flange), flangeDirection) Then
                memberInput.FlangeDirection = flangeDirection.ToString()
            End If
        End Sub

        ''' <summary>
        ''' Trims the four identifying texts, turning Nothing into c(), and rewrites a port matching
        ''' ap() or aQ() in any letter case to that exact spelling; any other port is only trimmed
        ''' and fails wherever validation demands one of the two.
        ''' </summary>
        Private Shared Sub CanonicalizeMirilioTopologyEndpointDomains(
                endpoint As MemberNode)
            If endpoint Is Nothing Then Return

            endpoint.NodeID = If(endpoint.NodeID, Resources2.ResourceStrings.c()).Trim()
            endpoint.PanelID = If(endpoint.PanelID, Resources2.ResourceStrings.c()).Trim()
            endpoint.MemberNum = If(endpoint.MemberNum, Resources2.ResourceStrings.c()).Trim()
            endpoint.Name = If(endpoint.Name, Resources2.ResourceStrings.c()).Trim()

            Dim endpointPort = If(endpoint.EndpointPort, Resources2.ResourceStrings.c()).Trim()
            If String.Equals(endpointPort, Resources2.ResourceStrings.ap(), StringComparison.OrdinalIgnoreCase) Then
                endpoint.EndpointPort = Resources2.ResourceStrings.ap()
            ElseIf String.Equals(endpointPort, Resources2.ResourceStrings.aQ(), StringComparison.OrdinalIgnoreCase) Then
                endpoint.EndpointPort = Resources2.ResourceStrings.aQ()
            Else
                endpoint.EndpointPort = endpointPort
            End If
        End Sub

        ''' <summary>
        ''' Validates each variant in turn and stops at the first failure, combining the variant key
        ''' and its message through ace(); a document with no variants passes.
        ''' </summary>
        Private Shared Function ValidateMirilioModelInputDocument(document As MirilioModelInputDocument) As String
            If document Is Nothing Then Return Resources2.ResourceStrings.acE()

            For Each variantEntry In If(document.Variants, New Dictionary(Of String, MirilioModelInputVariant)(StringComparer.OrdinalIgnoreCase))
                Dim variantError = ValidateMirilioModelInputVariant(variantEntry.Value)
                If Not String.IsNullOrWhiteSpace(variantError) Then Return String.Format(Resources2.ResourceStrings.ace(), variantEntry.Key, variantError)
            Next

            Return Resources2.ResourceStrings.c()
        End Function

        ''' <summary>
        ''' Enforces the topology rules for one variant and returns the first message found, or c()
        ''' when no rule fails. Operations are walked in list order and facts gathered from earlier
        ''' operations constrain later ones, so reordering operations can change the result.
        ''' </summary>
        Private Shared Function ValidateMirilioModelInputVariant(modelVariant As MirilioModelInputVariant) As String
            If modelVariant Is Nothing Then Return Resources2.ResourceStrings.acF()

            Dim operations = If(modelVariant.TopologyOperations, New List(Of TopologyOperation)())
            Dim nodeInputs = If(modelVariant.TopologyNodeInputs, New List(Of NodeInput)())
            ' A variant without operations may not carry node inputs; with neither, the early
            ' return means member records are not checked for duplicates.
            If Not operations.Any() Then
                If nodeInputs.Any() Then Return Resources2.ResourceStrings.acf()
                Return Resources2.ResourceStrings.c()
            End If

            ' Each node input needs a NodeID and Inputs with PanelID and MemberNum, and NodeIDs
            ' must be unique ignoring case, so 'n1' and 'N1' clash.
            Dim nodeInputsByNodeID As New Dictionary(Of String, NodeInput)(StringComparer.OrdinalIgnoreCase)
            For Each nodeInputRecord In nodeInputs
                If nodeInputRecord Is Nothing OrElse String.IsNullOrWhiteSpace(nodeInputRecord.NodeID) Then Return Resources2.ResourceStrings.acG()
                If nodeInputRecord.Inputs Is Nothing OrElse String.IsNullOrWhiteSpace(nodeInputRecord.Inputs.PanelID) OrElse String.IsNullOrWhiteSpace(nodeInputRecord.Inputs.MemberNum) Then
                    Return String.Format(Resources2.ResourceStrings.acg(), nodeInputRecord.NodeID)
                End If
                If nodeInputsByNodeID.ContainsKey(nodeInputRecord.NodeID) Then Return String.Format(Resources2.ResourceStrings.acH(), nodeInputRecord.NodeID)

                nodeInputsByNodeID.Add(nodeInputRecord.NodeID, nodeInputRecord)
            Next

            ' Sets shared by all operations, by what the code puts in them: operatedNodeIDs holds
            ' each endpoint that passed the reference check; sourceInputNodeIDs holds IDs produced
            ' as results; resultInputNodeIDs holds IDs consumed as sources; moveInputNodeIDs holds
            ' sources and participants not produced by an earlier result.
            Dim operatedNodeIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim sourceInputNodeIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim moveInputNodeIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim resultInputNodeIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim nodeMemberIdentityKeysByNodeID As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim nodeNamesByNodeID As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim nodeIDsByMemberIdentityKey As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim referencedNodesByNodeID As New Dictionary(Of String, MemberNode)(StringComparer.OrdinalIgnoreCase)
            Dim operationGroupIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Messages number operations and transforms from 1, hence the +1 on each index.
            For operationIndex = 0 To operations.Count - 1
                Dim operation = operations(operationIndex)
                If operation Is Nothing Then Return String.Format(Resources2.ResourceStrings.ach(), operationIndex + 1)

                ' Kinds are compared ordinally, so a different spelling is accepted only if
                ' normalization has already rewritten it. Validation must therefore always run
                ' after NormalizeMirilioModelInputVariant.
                Dim isMerge = String.Equals(operation.Kind, Resources2.ResourceStrings.aO(), StringComparison.Ordinal)
                Dim isSplitEqual = String.Equals(operation.Kind, Resources2.ResourceStrings.aP(), StringComparison.Ordinal)
                Dim isMoveConnection = String.Equals(operation.Kind, Resources2.ResourceStrings.ao(), StringComparison.Ordinal)
                If Not isMerge AndAlso Not isSplitEqual AndAlso Not isMoveConnection Then Return String.Format(Resources2.ResourceStrings.acI(), operationIndex + 1, operation.Kind)
                If String.IsNullOrWhiteSpace(operation.OperationGroupID) Then Return String.Format(Resources2.ResourceStrings.aci(), operationIndex + 1)
                ' OperationGroupID must be unique across the whole variant, ignoring case, not
                ' just within one operation.
                If Not operationGroupIDs.Add(operation.OperationGroupID) Then
                    Return String.Format(Resources2.ResourceStrings.acJ(),
                                         operationIndex + 1,
                                         operation.OperationGroupID)
                End If
                If operation.Transforms Is Nothing OrElse Not operation.Transforms.Any() Then Return String.Format(Resources2.ResourceStrings.acj(), operationIndex + 1)

                ' Per-operation sets: a lane may appear once among an operation's transforms, and
                ' a node ID may appear once as a participant, once as a source and once as a
                ' result within the operation.
                Dim participantLanes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim sourceLanes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim resultLanes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim moveParticipantLanes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' All transforms of one move operation must share one offset; the first
                ' transform's value is kept here and each later one is compared with it.
                Dim sharedMoveOffset As Decimal? = Nothing

                For transformIndex = 0 To operation.Transforms.Count - 1
                    Dim transform = operation.Transforms(transformIndex)
                    If transform Is Nothing Then Return String.Format(Resources2.ResourceStrings.acK(), operationIndex + 1, transformIndex + 1)
                    If String.IsNullOrWhiteSpace(transform.SymmetryLane) Then Return String.Format(Resources2.ResourceStrings.ack(), operationIndex + 1, transformIndex + 1)
                    If String.IsNullOrWhiteSpace(transform.SymmetryGroupID) Then Return String.Format(Resources2.ResourceStrings.acL(), operationIndex + 1, transformIndex + 1)
                    If Not participantLanes.Add(transform.SymmetryLane) Then
                        Return String.Format(Resources2.ResourceStrings.acl(),
                                             operationIndex + 1,
                                             transform.SymmetryLane)
                    End If
                    Dim sources = If(transform.Sources, New List(Of MemberNode)())
                    Dim results = If(transform.Results, New List(Of MemberNode)())
                    Dim participants = If(transform.Participants, New List(Of MemberNode)())
                    ' Shape rules by kind: a merge transform has exactly two sources, one result,
                    ' no participants and no MoveConnection; a split has one source and two
                    ' results; a move has no sources or results, exactly two participants and a
                    ' MoveConnection.
                    If isMerge AndAlso (sources.Count <> 2 OrElse results.Count <> 1 OrElse participants.Any() OrElse transform.MoveConnection IsNot Nothing) Then
                        Return String.Format(Resources2.ResourceStrings.acM(),
                                             operationIndex + 1,
                                             transform.SymmetryLane)
                    End If
                    If isSplitEqual AndAlso (sources.Count <> 1 OrElse results.Count <> 2 OrElse participants.Any() OrElse transform.MoveConnection IsNot Nothing) Then
                        Return String.Format(Resources2.ResourceStrings.acm(),
                                             operationIndex + 1,
                                             transform.SymmetryLane)
                    End If
                    If isMoveConnection AndAlso (sources.Any() OrElse results.Any() OrElse participants.Count <> 2 OrElse transform.MoveConnection Is Nothing) Then
                        Return String.Format(Resources2.ResourceStrings.acN(),
                                             operationIndex + 1,
                                             transform.SymmetryLane)
                    End If

                    ' For example, two move transforms with offsets 5 and 5 pass, while 5 followed
                    ' by 6 fails at the second transform with acn().
                    If isMoveConnection Then
                        If Not sharedMoveOffset.HasValue Then
                            sharedMoveOffset = transform.MoveConnection.AbsoluteOffsetFromOriginalMillimeters
                        ElseIf sharedMoveOffset.Value <> transform.MoveConnection.AbsoluteOffsetFromOriginalMillimeters Then
                            Return String.Format(Resources2.ResourceStrings.acn(), operationIndex + 1)
                        End If
                    End If

                    ' Participants are checked before sources and results, so the result checks
                    ' below already see this transform's own participants and sources.
                    For Each participant In participants
                        Dim participantError = ValidateMirilioTopologyNodeEndpointReference(participant, False, nodeInputsByNodeID, operatedNodeIDs, nodeMemberIdentityKeysByNodeID, nodeIDsByMemberIdentityKey, nodeNamesByNodeID)
                        If Not String.IsNullOrWhiteSpace(participantError) Then Return String.Format(Resources2.ResourceStrings.acO(), operationIndex + 1, transform.SymmetryLane, participantError)
                        If Not referencedNodesByNodeID.ContainsKey(participant.NodeID) Then referencedNodesByNodeID.Add(participant.NodeID, participant)
                        If Not moveParticipantLanes.Add(participant.NodeID) Then Return String.Format(Resources2.ResourceStrings.aco(), operationIndex + 1, participant.NodeID)

                        ' A node already consumed as a source by an earlier merge or split cannot
                        ' take part in a move; a participant not produced by an earlier result is
                        ' recorded as pre-existing, which later forbids any result from reusing
                        ' its ID.
                        If resultInputNodeIDs.Contains(participant.NodeID) Then Return String.Format(Resources2.ResourceStrings.acP(), participant.NodeID)
                        If Not sourceInputNodeIDs.Contains(participant.NodeID) Then moveInputNodeIDs.Add(participant.NodeID)
                        ' Each participant needs a port spelled exactly ap() or aQ(), which
                        ' normalization guarantees for any letter-case variant of those two.
                        If Not String.Equals(participant.EndpointPort, Resources2.ResourceStrings.ap(), StringComparison.Ordinal) AndAlso Not String.Equals(participant.EndpointPort, Resources2.ResourceStrings.aQ(), StringComparison.Ordinal) Then
                            Return String.Format(Resources2.ResourceStrings.acp(), participant.NodeID)
                        End If
                    Next

                    For Each source In sources
                        Dim sourceError = ValidateMirilioTopologyNodeEndpointReference(source, False, nodeInputsByNodeID, operatedNodeIDs, nodeMemberIdentityKeysByNodeID, nodeIDsByMemberIdentityKey, nodeNamesByNodeID)
                        If Not String.IsNullOrWhiteSpace(sourceError) Then Return String.Format(Resources2.ResourceStrings.acO(), operationIndex + 1, transform.SymmetryLane, sourceError)
                        If Not referencedNodesByNodeID.ContainsKey(source.NodeID) Then referencedNodesByNodeID.Add(source.NodeID, source)
                        If Not sourceLanes.Add(source.NodeID) Then Return String.Format(Resources2.ResourceStrings.acQ(), operationIndex + 1, source.NodeID)
                        ' A node may be consumed as a source only once in the whole variant: the
                        ' second merge or split naming it as a source fails here.
                        If Not resultInputNodeIDs.Add(source.NodeID) Then Return String.Format(Resources2.ResourceStrings.acq(), source.NodeID)
                        ' Sources not produced by an earlier result are likewise recorded as
                        ' pre-existing.
                        If Not sourceInputNodeIDs.Contains(source.NodeID) Then moveInputNodeIDs.Add(source.NodeID)
                        ' Only merge sources must carry one of the two ports; the port of a split
                        ' source is not checked.
                        If isMerge AndAlso Not String.Equals(source.EndpointPort, Resources2.ResourceStrings.ap(), StringComparison.Ordinal) AndAlso Not String.Equals(source.EndpointPort, Resources2.ResourceStrings.aQ(), StringComparison.Ordinal) Then
                            Return String.Format(Resources2.ResourceStrings.acR(), source.NodeID)
                        End If
                    Next

                    For Each result In results
                        Dim resultError = ValidateMirilioTopologyNodeEndpointReference(result, True, nodeInputsByNodeID, operatedNodeIDs, nodeMemberIdentityKeysByNodeID, nodeIDsByMemberIdentityKey, nodeNamesByNodeID)
                        If Not String.IsNullOrWhiteSpace(resultError) Then Return String.Format(Resources2.ResourceStrings.acO(), operationIndex + 1, transform.SymmetryLane, resultError)
                        If Not resultLanes.Add(result.NodeID) Then Return String.Format(Resources2.ResourceStrings.acr(), operationIndex + 1, result.NodeID)
                        ' A result may not reuse the ID of a node produced earlier, or of a
                        ' pre-existing source or participant, including those of this same
                        ' transform; a split of N1 into N1 and N2 therefore fails on N1.
                        If sourceInputNodeIDs.Contains(result.NodeID) OrElse moveInputNodeIDs.Contains(result.NodeID) Then Return String.Format(Resources2.ResourceStrings.acS(), result.NodeID)

                        ' Recording the result as produced lets later operations consume it as a
                        ' source without it counting as pre-existing. The checks just above mean
                        ' the ID is not yet in referencedNodesByNodeID, so the Add cannot collide.
                        sourceInputNodeIDs.Add(result.NodeID)
                        referencedNodesByNodeID.Add(result.NodeID, result)
                    Next
                Next
            Next

            ' Every node input must be used by at least one endpoint that passed the reference
            ' check; an input nothing refers to is reported through acs().
            For Each referencedNodeID In nodeInputsByNodeID.Keys
                If Not operatedNodeIDs.Contains(referencedNodeID) Then Return String.Format(Resources2.ResourceStrings.acs(), referencedNodeID)
            Next

            ' Member records without PanelID or MemberNum are ignored; the rest need unique
            ' identity keys, so 'P1'/'M1' and ' p1 '/'m1' clash.
            Dim inputsByMemberIdentityKey As New Dictionary(Of String, MirilioMemberInputRecord)(StringComparer.OrdinalIgnoreCase)
            For Each memberInput In If(modelVariant.Members, New List(Of MirilioMemberInputRecord)())
                If memberInput Is Nothing OrElse String.IsNullOrWhiteSpace(memberInput.PanelID) OrElse String.IsNullOrWhiteSpace(memberInput.MemberNum) Then Continue For
                Dim memberIdentityKey = CreateMirilioMemberIdentityKey(memberInput.PanelID, memberInput.MemberNum)
                If inputsByMemberIdentityKey.ContainsKey(memberIdentityKey) Then
                    Return String.Format(Resources2.ResourceStrings.acT(),
                                         memberInput.PanelID,
                                         memberInput.MemberNum)
                End If

                inputsByMemberIdentityKey.Add(memberIdentityKey, memberInput)
            Next

            ' Cross-check between topology and members: a node consumed as a source must no longer
            ' have a member record, while every other referenced node must have one whose settings
            ' match its stored Inputs. For a merge of N1 and N2 into N3, Members may list N3's
            ' member but not N1's or N2's.
            For Each referencedNodeEntry In referencedNodesByNodeID
                Dim nodeMemberKey = CreateMirilioMemberIdentityKey(referencedNodeEntry.Value.PanelID, referencedNodeEntry.Value.MemberNum)
                If resultInputNodeIDs.Contains(referencedNodeEntry.Key) Then
                    If Not inputsByMemberIdentityKey.ContainsKey(nodeMemberKey) Then Continue For
                    Return String.Format(Resources2.ResourceStrings.act(), referencedNodeEntry.Key)
                End If

                If Not inputsByMemberIdentityKey.ContainsKey(nodeMemberKey) Then Return String.Format(Resources2.ResourceStrings.acU(), referencedNodeEntry.Key)

                ' The indexer cannot miss, because every referenced node passed the reference
                ' check, which required a node input under its ID.
                If Not MembersEquivalent(inputsByMemberIdentityKey(nodeMemberKey), nodeInputsByNodeID(referencedNodeEntry.Key).Inputs) Then
                    Return String.Format(Resources2.ResourceStrings.acu(), referencedNodeEntry.Key)
                End If
            Next

            Return Resources2.ResourceStrings.c()
        End Function

        ''' <summary>
        ''' Checks one endpoint against the node inputs and against every endpoint seen so far in
        ''' the variant, recording its name, member key and node ID in the shared maps on first
        ''' sight. On success it marks the node as operated and returns c(); otherwise it returns a
        ''' message naming the node.
        ''' </summary>
        Private Shared Function ValidateMirilioTopologyNodeEndpointReference(
                endpointReference As MemberNode,
                requireCarriedMemberID As Boolean,
                nodeInputsByNodeID As Dictionary(Of String, NodeInput),
                operatedNodeIDs As HashSet(Of String),
                nodeMemberIdentityKeysByNodeID As Dictionary(Of String, String),
                nodeIDsByMemberIdentityKey As Dictionary(Of String, String),
                nodeNamesByNodeID As Dictionary(Of String, String)) As String
            If endpointReference Is Nothing OrElse String.IsNullOrWhiteSpace(endpointReference.NodeID) Then Return Resources2.ResourceStrings.acV()

            If String.IsNullOrWhiteSpace(endpointReference.PanelID) OrElse String.IsNullOrWhiteSpace(endpointReference.MemberNum) Then
                Return String.Format(Resources2.ResourceStrings.acv(), endpointReference.NodeID)
            End If
            If String.IsNullOrWhiteSpace(endpointReference.Name) Then
                Return String.Format(Resources2.ResourceStrings.acW(),
                                     endpointReference.NodeID)
            End If

            ' One NodeID must carry the same Name, compared case-sensitively, in every operation
            ' that mentions it.
            Dim existingName As String = Nothing
            If nodeNamesByNodeID.TryGetValue(endpointReference.NodeID, existingName) AndAlso
               Not String.Equals(existingName, endpointReference.Name, StringComparison.Ordinal) Then
                Return String.Format(Resources2.ResourceStrings.acw(),
                                     endpointReference.NodeID)
            End If
            If Not nodeNamesByNodeID.ContainsKey(endpointReference.NodeID) Then nodeNamesByNodeID.Add(endpointReference.NodeID, endpointReference.Name)

            ' The node's member identity must stay fixed across mentions, and no two NodeIDs may
            ' share one identity; N1 on P1/M1 followed by N2 on p1/M1 fails with acx().
            Dim memberIdentityKey = CreateMirilioMemberIdentityKey(endpointReference.PanelID, endpointReference.MemberNum)
            Dim existingMemberIdentityKey As String = Nothing
            If nodeMemberIdentityKeysByNodeID.TryGetValue(endpointReference.NodeID, existingMemberIdentityKey) AndAlso
               Not String.Equals(existingMemberIdentityKey, memberIdentityKey, StringComparison.OrdinalIgnoreCase) Then
                Return String.Format(Resources2.ResourceStrings.acX(),
                                     endpointReference.NodeID)
            End If
            If Not nodeMemberIdentityKeysByNodeID.ContainsKey(endpointReference.NodeID) Then nodeMemberIdentityKeysByNodeID.Add(endpointReference.NodeID, memberIdentityKey)

            Dim existingRepresentativeNodeID As String = Nothing
            If nodeIDsByMemberIdentityKey.TryGetValue(memberIdentityKey, existingRepresentativeNodeID) AndAlso
               Not String.Equals(existingRepresentativeNodeID, endpointReference.NodeID, StringComparison.OrdinalIgnoreCase) Then
                Return String.Format(Resources2.ResourceStrings.acx(),
                                     endpointReference.PanelID,
                                     endpointReference.MemberNum)
            End If
            If Not nodeIDsByMemberIdentityKey.ContainsKey(memberIdentityKey) Then nodeIDsByMemberIdentityKey.Add(memberIdentityKey, endpointReference.NodeID)

            ' The endpoint must have a node input naming the same member; the node input loop
            ' above already rejected any record whose Inputs is Nothing, so Inputs is present
            ' here.
            Dim nodeInputRecord As NodeInput = Nothing
            If Not nodeInputsByNodeID.TryGetValue(endpointReference.NodeID, nodeInputRecord) Then
                Return String.Format(Resources2.ResourceStrings.acY(),
                                     endpointReference.NodeID)
            End If
            If Not String.Equals(CreateMirilioMemberIdentityKey(nodeInputRecord.Inputs.PanelID, nodeInputRecord.Inputs.MemberNum), memberIdentityKey, StringComparison.OrdinalIgnoreCase) Then
                Return String.Format(Resources2.ResourceStrings.acy(),
                                     endpointReference.NodeID)
            End If

            ' Only endpoints that pass every check count toward the rule that each node input must
            ' be used.
            operatedNodeIDs.Add(endpointReference.NodeID)
            Return Resources2.ResourceStrings.c()
        End Function

        ''' <summary>
        ''' Builds the key under which panel and member pairs are compared, passing the trimmed
        ''' PanelID, its length and the trimmed MemberNum to acZ(), with Nothing counted as c().
        ''' Trimming means ' P1 ' and 'P1' give the same key, and callers compare keys ignoring
        ''' case.
        ''' </summary>
        Private Shared Function CreateMirilioMemberIdentityKey(panelID As String, memberNum As String) As String
            Dim normalizedPanelID = If(panelID, Resources2.ResourceStrings.c()).Trim()
            Dim normalizedMemberNum = If(memberNum, Resources2.ResourceStrings.c()).Trim()
            Return String.Format(Resources2.ResourceStrings.acZ(), normalizedPanelID.Length, normalizedPanelID, normalizedMemberNum)
        End Function

        ''' <summary>
        ''' Copies the sidecar to a name built from its path and the local time formatted with
        ''' acz(), returning that name; if a file of that name already exists, a new GUID is added
        ''' so two backups in the same time slot do not collide.
        ''' </summary>
        Private Shared Function CreateMirilioModelInputBackup(sidecarPath As String) As String
            Dim timestamp = DateTime.Now.ToString(Resources2.ResourceStrings.acz())
            Dim backupPath = String.Format(Resources2.ResourceStrings.aDA(), sidecarPath, timestamp)
            If File.Exists(backupPath) Then backupPath = String.Format(Resources2.ResourceStrings.aDa(), sidecarPath, timestamp, Guid.NewGuid())

            ' Overwrite is False, so File.Copy throws rather than replacing an existing file, and
            ' SaveDocument or CopyDocument then stops before writing the sidecar.
            File.Copy(sidecarPath, backupPath, False)
            Return backupPath
        End Function

        ''' <summary>
        ''' The private constructor leaves no way to create an instance from outside the class; all
        ''' of its members are Shared.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
