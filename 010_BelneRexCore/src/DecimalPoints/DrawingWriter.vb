Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace DecimalPoints
''' <summary>
''' Builds the plotting tool's script text. All members are shared, and the private constructor
''' blocks instances.
''' </summary>
Friend NotInheritable Class DrawingWriter
    ''' <summary>
    ''' These names are the files that must exist in the template folder, not lines of output.
    ''' </summary>
    Private Shared ReadOnly MetadataLines() As String = {
        Resources.StringTable.GetCachedString1035(),
        Resources.StringTable.GetCachedString1036(),
        Resources.StringTable.GetCachedString1037(),
        Resources.StringTable.GetCachedString1038(),
        Resources.StringTable.GetCachedString1039(),
        Resources.StringTable.GetCachedString1040(),
        Resources.StringTable.GetCachedString1041(),
        Resources.StringTable.GetCachedString1042(),
        Resources.StringTable.GetCachedString1043()
}

    Private Sub New()
    End Sub

    ''' <summary>Gets the template folder.</summary>
    ''' <returns>The template folder.</returns>
    Friend Shared Function GetTemplateFolder() As String
        ' Resolved from the application base directory, so the current working directory does not
        ' matter.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            Resources.StringTable.GetCachedString1044(), Resources.StringTable.GetCachedString1045())
    End Function
    ''' <summary>Verifies the required files in a folder.</summary>
    ''' <param name="folder">The folder.</param>
    ''' <exception cref="ArgumentException">
    ''' The folder is null or whitespace.</exception>
    ''' <exception cref="FileNotFoundException">
    ''' Every file must exist in the folder.</exception>
    Friend Shared Sub VerifyRequiredFiles(folder As String)

        If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException(Resources.StringTable.GetCachedString1046(), Resources.StringTable.GetCachedString1047())

        Dim missingFiles = New List(Of String)

        For Each fileName In MetadataLines

            If File.Exists(Path.Combine(folder, fileName)) Then Continue For

            missingFiles.Add(fileName)
        Next

        ' Every missing name goes into one message, and the first missing path becomes the
        ' exception's FileName.
        If missingFiles.Count <= 0 Then Return

        Dim firstMissing = Path.Combine(folder, missingFiles(0))
        Throw New FileNotFoundException(Resources.StringTable.GetCachedString1048() &
                String.Join(Resources.StringTable.GetText5(), missingFiles), firstMissing)
    End Sub
    ''' <summary>Creates the TECPlot input file.</summary>
    Friend Shared Sub WriteDrawing(writer As LineWriter,
                   folder As String,
                   items As IEnumerable(Of ClearanceResult))

        If writer Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1049())
        If items Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1050())

        ' Copied so the input is enumerated only once. An empty list returns before the folder
        ' check, so nothing is required and nothing is written.
        Dim itemList = New List(Of ClearanceResult)(items)

        If itemList.Count = 0 Then Return

        ' The folder is checked before any output, so a missing file leaves the writer untouched.
        VerifyRequiredFiles(folder)
        ' All descriptions are built before the first write, so if any item throws, nothing is
        ' written.
        Dim descriptions = New List(Of String)(itemList.Count)

        For Each item In itemList

            If TypeOf item Is ClearanceSpec Then
                descriptions.Add(DescribeString(DirectCast(item, ClearanceSpec)))

            Else
                ' A null item, or any other ClearanceResult subtype, fails here or inside
                ' DescribeArm.
                descriptions.Add(DescribeArm(DirectCast(item, ArmDrawing)))
            End If
        Next

        Dim folderText = FormatFolder(folder)
        ' Output order: script header, then the quoted folder, then one wrapped block per item.
        writer.Append(ReadEmbeddedText())
        writer.Append(Resources.StringTable.GetCachedString1051() & QuoteText(folderText) & Resources.StringTable.GetCachedString1052())

        For Each description In descriptions
            writer.Append(WrapLines(description))
        Next

    End Sub
    ''' <summary>Creates the description of a string.</summary>
    ''' <param name="spec">The string.</param>
    ''' <exception cref="ArgumentNullException">The string is null.</exception>
    Friend Shared Function DescribeString(spec As ClearanceSpec) As String

        If spec Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1053())

        Dim items = New List(Of String) From {
            FormatPoint(spec.AttachmentPoint),
            FormatValue(spec.HangerLengthMillimetres),
            FormatValue(spec.InsulatorLengthMillimetres),
            FormatValue(spec.AdditionalLinksLengthMillimetres),
            QuoteText(spec.BundleType),
            FormatValue(spec.SpacingMillimetres),
            FormatValue(spec.WidthSpacingMillimetres)
}
        ' Angles and radii are two parallel lists in the same swing order.
        items.Add(FormatValue(spec.Swings.Select(Function(swing) swing.AngleDegrees)))
        items.Add(FormatValue(spec.Swings.Select(Function(swing) swing.RadiusMillimetres)))
        items.Add(If(spec.StringType = Resources.StringTable.GetText163() OrElse spec.TowerSide = Resources.StringTable.CachedText459(), Resources.StringTable.GetText253(), Resources.StringTable.GetCachedString1054()))
        items.Add(Resources.StringTable.GetText253())
        ' A plane always produces two fields, and a null plane writes two placeholders, which
        ' keeps later fields in position.
        AddPlane(items, spec.TowerPlane)
        AddPlane(items, spec.ArmBottomPlane)
        AddPlane(items, spec.ArmTopPlane)

        items.AddRange(New String() {
            QuoteText(spec.StringType),
            FormatValue(spec.SecondAttachmentPoint),
            FormatValue(spec.VerticalOffsetMillimetres),
            FormatValue(spec.LowerHangerMillimetres),
            FormatValue(spec.LowerInsulatorMillimetres)})

        ' For every string type except one, the prefix formats both attachment points, and
        ' FormatPoint throws if SecondAttachmentPoint is null. The earlier FormatValue call
        ' accepts null.
        Dim prefix = If(spec.StringType = Resources.StringTable.GetText175(),
            Resources.StringTable.GetText0(),
            Resources.StringTable.GetCachedString1055() & FormatPoint(spec.AttachmentPoint) & Resources.StringTable.GetCachedString753() & FormatPoint(spec.SecondAttachmentPoint) & Resources.StringTable.GetCachedString1056())

        Dim text = prefix & Resources.StringTable.GetCachedString1057() & String.Join(Resources.StringTable.GetCachedString753(), items) & Resources.StringTable.CachedText578()

        ' Strings pass no elevation, so the ground shield block ends with a placeholder.
        Return WrapInContext(spec.Context, AppendGroundShield(text, spec.GroundShield, Nothing))
    End Function
    ''' <summary>Creates the description of an arm.</summary>
    ''' <param name="arm">The arm.</param>
    ''' <exception cref="InvalidOperationException">The arm has no plan origin.</exception>
    Friend Shared Function DescribeArm(arm As ArmDrawing) As String

        ' PlanOrigin is required because every plan point and plan plane is offset by it.
        If arm.PlanOrigin Is Nothing Then Throw New InvalidOperationException(Resources.StringTable.GetCachedString1058())

        Dim frontPoint = AddPoints(arm.FrontPlanPoint, arm.PlanOrigin)
        Dim backPoint = AddPoints(arm.BackPlanPoint, arm.PlanOrigin)

        ' Positional: each entry becomes one field, in this order.
        Dim values = New Decimal() {arm.StrainPlateWidth, arm.DeviationRadians, arm.InsulatorLength, arm.InsulatorLength, arm.DownDrop, arm.JumperDepth, arm.DeviationRadians}
        Dim header = Resources.StringTable.GetCachedString1059() & FormatCoordinates(frontPoint) & Resources.StringTable.GetCachedString753() & FormatCoordinates(backPoint) &
                Resources.StringTable.GetCachedString753() & FormatCoordinates(arm.ElevationPoint) & Resources.StringTable.GetCachedString753() &
                String.Join(Resources.StringTable.GetCachedString753(), values.Select(Function(value) FormatValue(value))) &
                Resources.StringTable.GetCachedString841()

        Dim sideText = If(arm.Side = Resources.StringTable.GetText183(), Resources.StringTable.GetText253(), Resources.StringTable.GetCachedString1054())

        ' Reused unchanged in the pilot record below.
        Dim bundleItems = New List(Of String) From {
            QuoteText(arm.BundleType),
            FormatValue(arm.Spacing),
            FormatValue(arm.WidthSpacing),
            Resources.StringTable.GetText173()
}
        Dim angleText = FormatValue(arm.Swings.Select(Function(swing) swing.AngleDegrees))
        Dim radiusText = FormatValue(arm.Swings.Select(Function(swing) swing.RadiusMillimetres))

        Dim planeItems = New List(Of String)

        AddPlane(planeItems, arm.TowerPlane)
        AddPlane(planeItems, arm.ArmBottomPlane)
        AddPlane(planeItems, arm.ArmTopPlane)

        Dim items = New List(Of String) From {
            header
        }

        items.AddRange(bundleItems)

        ' Max throws InvalidOperationException when Swings is empty.
        items.AddRange({FormatValue(arm.Swings.Max(Function(swing) swing.RadiusMillimetres)), angleText, radiusText, sideText,
            If(arm.PilotCount > 0, Resources.StringTable.GetText339(), Resources.StringTable.GetCachedString1060())})

        items.AddRange(planeItems)
        AddPlane(items, OffsetPlane(arm.FrontPlanPlane, arm.PlanOrigin))
        AddPlane(items, OffsetPlane(arm.BackPlanPlane, arm.PlanOrigin))

        Dim text = Resources.StringTable.GetCachedString1061() & String.Join(Resources.StringTable.GetCachedString753(), items) & Resources.StringTable.CachedText578()

        If arm.PilotCount > 0 Then

            ' One pilot uses PilotPlanPoint if set, otherwise the front point. Two pilots use the
            ' front point, then the back point. A count above 2 still writes only the first point,
            ' but the full count is written.
            Dim pilotPoint = If(arm.PilotCount = 1 AndAlso arm.PilotPlanPoint IsNot Nothing,
                    AddPoints(arm.PilotPlanPoint, arm.PlanOrigin), frontPoint)

            text = text & Resources.StringTable.GetCachedString1062() & FormatPoint(pilotPoint) & Resources.StringTable.CachedText578()

            If arm.PilotCount = 2 Then
                text = text & Resources.StringTable.GetCachedString1062() & FormatPoint(backPoint) & Resources.StringTable.CachedText578()
            End If

            Dim pilotItems = New List(Of String) From {
                FormatPoint(arm.ElevationPoint),
                FormatValue(arm.PilotHanger),
                QuoteText(Resources.StringTable.GetText175()),
                arm.PilotCount.ToString(CultureInfo.InvariantCulture),
                FormatValue(arm.PilotLength)
}
            pilotItems.AddRange(bundleItems)
            pilotItems.AddRange(New String() {angleText, radiusText, sideText})
            pilotItems.AddRange(planeItems)
            pilotItems.AddRange(New String() {Resources.StringTable.GetCachedString1060(), Resources.StringTable.GetCachedString1060(), Resources.StringTable.GetCachedString1060()})

            text = text & Resources.StringTable.GetCachedString1063() & String.Join(Resources.StringTable.GetCachedString753(), pilotItems) & Resources.StringTable.CachedText578()
        End If


        ' Arms pass ElevationPoint, so it follows the ground shield values.
        Return WrapInContext(arm.Context, AppendGroundShield(text, arm.GroundShield, arm.ElevationPoint))
    End Function

    Private Shared Function WrapInContext(context As String, text As String) As String
        Return Resources.StringTable.GetCachedString1064() & QuoteText(context) & Resources.StringTable.GetCachedString1065() & text & Resources.StringTable.GetCachedString1066()
    End Function

    ''' <summary>Reads the embedded script header.</summary>
    Friend Shared Function ReadEmbeddedText() As String
        ' GetManifestResourceStream returns Nothing for an unknown name, and the StreamReader
        ' constructor then throws ArgumentNullException.
        Using resourceStream = GetType(DrawingWriter).Assembly.GetManifestResourceStream(Resources.StringTable.GetCachedString1067())
            Using reader = New StreamReader(resourceStream)
                Dim prefix As String = Resources.StringTable.GetCachedString1068()
                Dim separator As String = Resources.StringTable.GetCachedString1006()
                ' Blank lines and lines starting with the marker below are dropped. The rest are
                ' trimmed and joined with the same separator WrapLines inserts.
                Dim lines = reader.ReadToEnd().Split(New String() {Resources.StringTable.GetCachedString756(), Resources.StringTable.GetCachedString1069()}, StringSplitOptions.RemoveEmptyEntries)
                Dim usedLines = lines.Where(Function(line) Not line.TrimStart().StartsWith(Resources.StringTable.GetCachedString1110(), StringComparison.Ordinal))
                Return prefix & String.Join(separator, usedLines.Select(Function(line) line.Trim())) & Resources.StringTable.CachedText578()
            End Using
        End Using
    End Function

    ''' <summary>Breaks long text at spaces outside quotes.</summary>
    Friend Shared Function WrapLines(text As String) As String
        Dim builder As New StringBuilder()
        Dim inQuotes As Boolean = False
        Dim escaped As Boolean = False
        Dim lineLength As Integer = 0

        For Each character As Char In text
            ' A line breaks only at an unquoted space once 900 characters have built up, and the
            ' space is replaced, not kept. A 950-character quoted value stays on one line.
            If character = " "c AndAlso Not inQuotes AndAlso lineLength >= 900 Then
                builder.Append(Resources.StringTable.GetCachedString1006())
                lineLength = 0
            Else
                builder.Append(character)
                lineLength += 1
            End If

            ' The escaped flag is checked first, so the character after a backslash inside quotes
            ' cannot end the quoted region.
            If escaped Then
                escaped = False
            ElseIf inQuotes AndAlso character = "\"c Then
                escaped = True
            ElseIf character = """"c Then
                inQuotes = Not inQuotes
            End If
        Next

        Return builder.ToString()
    End Function

    Private Shared Function AppendGroundShield(text As String,
                       shield As GroundShield,
                       Optional elevation As DecimalPoint = Nothing) As String

        If shield Is Nothing Then Return text

        Dim values = New Decimal() {shield.GroundY, shield.RequiredGroundClearance, shield.MaximumSag, shield.SagError}
        Dim shieldText = Resources.StringTable.GetCachedString1070() & If(shield.ShieldPoint Is Nothing, Resources.StringTable.GetCachedString1060(), FormatCoordinates(shield.ShieldPoint)) & Resources.StringTable.GetCachedString753() &
                String.Join(Resources.StringTable.GetCachedString753(), values.Select(Function(value) FormatValue(value))) &
                Resources.StringTable.CachedText578()

        Return Resources.StringTable.GetCachedString1071() & text & Resources.StringTable.GetCachedString1072() & shieldText & Resources.StringTable.GetCachedString753() & FormatValue(elevation) & Resources.StringTable.CachedText578()
    End Function

    Private Shared Sub AddPlane(items As List(Of String),
                 plane As PlanSegment)

        ' A null plane still adds two fields.
        items.Add(FormatValue(If(plane Is Nothing, Nothing, plane.StartPoint)))
        items.Add(FormatValue(If(plane Is Nothing, Nothing, plane.EndPoint)))
    End Sub
    ''' <summary>Translates the point by a given offset.</summary>
    ''' <param name="point">The point.</param>
    ''' <param name="offset">The offset.</param>
    ''' <returns>The translated point.</returns>
    Friend Shared Function AddPoints(point As DecimalPoint, offset As DecimalPoint) As DecimalPoint
        ' Both points must be non-null. For example, (1, 2) offset by (10, 20) gives (11, 22).
        Return New DecimalPoint(point.X + offset.X, point.Y + offset.Y)
    End Function

    ''' <summary>Translates the plane by a given offset.</summary>
    ''' <param name="plane">The plane.</param>
    ''' <param name="offset">The offset.</param>
    ''' <returns>
    ''' A plane with each point translated, or null if the plane is null.
    ''' </returns>
    Private Shared Function OffsetPlane(plane As PlanSegment, offset As DecimalPoint) As PlanSegment
        Return If(plane Is Nothing, Nothing, New PlanSegment(AddPoints(plane.StartPoint, offset), AddPoints(plane.EndPoint, offset)))
    End Function

    Private Shared Function FormatValue(values As IEnumerable(Of Decimal)) As String
        Return Resources.StringTable.GetCachedString1070() & String.Join(Resources.StringTable.GetCachedString753(), values.Select(Function(value) FormatValue(value))) & Resources.StringTable.CachedText578()
    End Function

    Private Shared Function FormatValue(point As DecimalPoint) As String
        Return If(point Is Nothing, Resources.StringTable.GetCachedString1060(), FormatPoint(point))
    End Function

    Private Shared Function FormatFolder(folder As String) As String

        ' A relative folder resolves against the current directory. Trailing separators are
        ' trimmed and exactly one is added back.
        Return (Path.GetFullPath(folder).TrimEnd(
                Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) &
                Path.DirectorySeparatorChar).Replace(Resources.StringTable.GetCachedString1073(), Resources.StringTable.GetCachedString1074())
    End Function

    Private Shared Function FormatPoint(point As DecimalPoint) As String
        ' Use FormatValue for a point that may be null; this one throws.
        If point Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1075())
        Return Resources.StringTable.GetCachedString1076() & FormatCoordinates(point)
    End Function

    Private Shared Function FormatCoordinates(point As DecimalPoint) As String
        Return Resources.StringTable.GetCachedString1077() & FormatValue(point.X) & Resources.StringTable.GetCachedString753() & FormatValue(point.Y) & Resources.StringTable.CachedText578()
    End Function
    ''' <summary>Writes a number as a string.</summary>
    ''' <param name="number">The number.</param>
    ''' <returns>The number as a string.</returns>
    Private Shared Function FormatValue(number As Decimal?) As String
        ' A missing value writes the same placeholder as a missing point.
        Return If(Not number.HasValue, Resources.StringTable.GetCachedString1060(), FormatValue(number.Value))
    End Function
    ''' <summary>Writes a number as a string.</summary>
    ''' <param name="number">The number.</param>
    ''' <returns>The number as a string.</returns>
    Private Shared Function FormatValue(number As Decimal) As String
        ' Invariant culture keeps the decimal separator independent of the system locale.
        Return number.ToString(Resources.StringTable.GetCachedString1078(), CultureInfo.InvariantCulture)
    End Function
    ''' <summary>Writes the value as a quoted string.</summary>
    ''' <param name="value">The value.</param>
    ''' <returns>The new string.</returns>
    ''' <exception cref="ArgumentNullException">The value is null.</exception>
    Private Shared Function QuoteText(value As String) As String
        If value Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1079())
        Dim quote As String = Resources.StringTable.CachedText380()
        ' Line breaks are replaced before escaping. The first Replace on the next line must run
        ' before the quote Replace, or the marks added before quotes would be rewritten too.
        Dim text As String = value.Replace(Resources.StringTable.GetCachedString1006(), Resources.StringTable.GetCachedString753()).Replace(Resources.StringTable.GetCachedString756(), Resources.StringTable.GetCachedString753()).Replace(Resources.StringTable.GetCachedString1069(), Resources.StringTable.GetCachedString753())
        text = text.Replace(Resources.StringTable.GetCachedString1073(), Resources.StringTable.GetCachedString1080()).Replace(quote, Resources.StringTable.GetCachedString1073() & quote)
        Return quote & text & quote
    End Function

End Class
End Namespace
