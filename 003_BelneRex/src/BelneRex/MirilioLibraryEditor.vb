' Converts a JSON library file into a TglbLibrary and back again. The file holds a type, a
' version, a field list and named groups whose items are field-to-value dictionaries. Loading
' first gathers the complete field set, then builds one row per item and converts JSON values into
' decimals, strings, booleans or Nothing. When a "Name" field exists, each row's Name is
' overwritten with a key derived by BuildRowKey from its other fields. Serialize writes the fields
' and rows back as indented camelCase JSON, and ValidateBoltParameters passes bolt_parameters.json
' through a separate loader.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace BelneRex
Public NotInheritable Class MirilioLibraryEditor

    ''' <summary>
    ''' Mirrors the file layout. It is read with case-insensitive property binding and written with
    ''' camelCase names, so both spellings round-trip.
    ''' </summary>
    Private Class LibraryDocument
        Public Property LibraryType As String
        Public Property Version As Integer
        Public Property Fields As List(Of String)
        Public Property Groups As List(Of GroupDocument)
    End Class

    ''' <summary>
    ''' Each item is one row keyed by field name; on load, System.Text.Json gives each Object value
    ''' as a JsonElement, which NormalizeValue unwraps.
    ''' </summary>
    Private Class GroupDocument
        Public Property Name As String
        Public Property Items As List(Of Dictionary(Of String, Object))
    End Class

    ''' <summary>
    ''' Every library field is preset to Nothing so each row carries the full field set. A
    ''' key-building delegate capturing this library and group is passed to the row only when a Name
    ''' field exists.
    ''' </summary>
    Public Shared Function CreateRow(_Library As TglbLibrary, _Group As TglbGroup) As TglbRow
        Dim NewRow = New TglbRow(If(_Library.Fields.Any(Function(f) IsKeyField(f)), New Func(Of TglbRow, String)(Function(Row) BuildRowKey(_Library, _Group, Row)), Nothing))

        For Each Field In _Library.Fields
            NewRow(Field) = Nothing
        Next

        Return NewRow
    End Function

    Public Shared Function LoadFromJson(_DisplayName As String, _FilePath As String, _Json As String) As TglbLibrary
        Dim Serializer As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }

        ' Malformed JSON throws from Deserialize itself; Nothing comes back only for a literal
        ' null document.
        Dim LibraryFile As LibraryDocument = JsonSerializer.Deserialize(Of LibraryDocument)(_Json, Serializer)
        If (LibraryFile Is Nothing) Then
            Throw New InvalidDataException($"Library json is invalid '{_FilePath}'.")
        End If

        Dim NewLibrary As New TglbLibrary With {
            .DisplayName = _DisplayName,
            .FilePath = _FilePath,
            .LibraryType = If(String.IsNullOrWhiteSpace(LibraryFile.LibraryType), _DisplayName, LibraryFile.LibraryType),
            .Version = LibraryFile.Version
        }

        ' Field names are deduplicated ignoring case, and the first spelling seen wins, so
        ' ["Diameter","diameter"] yields only "Diameter".
        Dim KnownFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each FieldName In If(LibraryFile.Fields, New List(Of String)())
            If String.IsNullOrWhiteSpace(FieldName) Then
                Continue For
            End If

            If KnownFields.Add(FieldName) Then
                NewLibrary.Fields.Add(FieldName)
            End If
        Next

        ' This pass appends keys that appear in rows but were not declared, in encounter order,
        ' after the declared fields. It must finish before any row is built so every row gets
        ' every field.
        For Each SerializedGroup In If(LibraryFile.Groups, New List(Of GroupDocument)())
            For Each Row In If(SerializedGroup.Items, New List(Of Dictionary(Of String, Object))())
                If Row Is Nothing Then
                    Continue For
                End If

                For Each FieldName In Row.Keys
                    If KnownFields.Add(FieldName) Then
                        NewLibrary.Fields.Add(FieldName)
                    End If
                Next
            Next
        Next

        For Each SerializedGroup In If(LibraryFile.Groups, New List(Of GroupDocument)())
            Dim Group As New TglbGroup With {
                .Name = If(SerializedGroup.Name, String.Empty)
            }

            For Each SerializedRow In If(SerializedGroup.Items, New List(Of Dictionary(Of String, Object))())
                Dim Row = CreateRow(NewLibrary, Group)

                For Each FieldName In NewLibrary.Fields
                    Dim SerializedValue As Object = Nothing
                    ' The deserialized dictionary compares keys case-sensitively, so an exact
                    ' lookup is tried first and then the first key equal ignoring case. For field
                    ' "Diameter" and item key "diameter", the second lookup succeeds; with no
                    ' match at all the field stays Nothing.
                    If (SerializedRow IsNot Nothing AndAlso (SerializedRow.TryGetValue(FieldName, SerializedValue) _
                            OrElse SerializedRow.TryGetValue(If(SerializedRow.Keys.FirstOrDefault(Function(k) String.Equals(k, FieldName, StringComparison.OrdinalIgnoreCase)), FieldName), SerializedValue))) Then
                        Row(FieldName) = NormalizeValue(SerializedValue)
                    End If
                Next

                ' Any Name value stored in the file is discarded in favour of the derived key.
                If NewLibrary.Fields.Any(Function(f) IsKeyField(f)) Then
                    Row("Name") = BuildRowKey(NewLibrary, Group, Row)
                End If

                Group.Items.Add(Row)
            Next

            NewLibrary.Groups.Add(Group)
        Next

        ' Selects the first group, or Nothing when the file has no groups.
        NewLibrary.SelectedGroup = NewLibrary.Groups.FirstOrDefault()

        Return NewLibrary
    End Function

    Public Shared Function Serialize(_Library As TglbLibrary) As String
        Dim Model = New LibraryDocument With {
            .LibraryType = _Library.LibraryType,
            .Version = _Library.Version,
            .Fields = _Library.Fields.ToList(),
            .Groups = New List(Of GroupDocument)
        }

        For Each Group As TglbGroup In _Library.Groups
            Dim SerializedGroup As New GroupDocument With {
                .Name = Group.Name,
                .Items = New List(Of Dictionary(Of String, Object))
            }

            For Each Row As TglbRow In Group.Items
                ' Only library fields are written, so entries outside the field list are dropped
                ' and missing values become null.
                Dim SerializedRow As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

                For Each FieldName In _Library.Fields
                    Dim FieldValue As Object = Nothing
                    Row.TryGetValue(FieldName, FieldValue)
                    ' TextField keeps its text as-is so content such as "007" is not turned into
                    ' the number 7, which SerializeFieldValue would do for any other field.
                    If Not String.Equals(FieldName, "TextField", StringComparison.OrdinalIgnoreCase) Then
                        SerializedRow(FieldName) = SerializeFieldValue(FieldValue)
                    ElseIf FieldValue IsNot Nothing Then
                        SerializedRow(FieldName) = Convert.ToString(FieldValue, CultureInfo.InvariantCulture)
                    Else
                        SerializedRow(FieldName) = Nothing
                    End If
                Next

                SerializedGroup.Items.Add(SerializedRow)
            Next

            Model.Groups.Add(SerializedGroup)
        Next

        ' The naming policy renames LibraryDocument and GroupDocument properties only; row
        ' dictionary keys keep their field spelling.
        Dim Serializer As New JsonSerializerOptions With {
            .WriteIndented = True,
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
        }

        Return JsonSerializer.Serialize(Model, Serializer)
    End Function

    ''' <summary>
    ''' Returns silently unless the file name, ignoring folder and case, is bolt_parameters.json;
    ''' the JSON text is then handed to AlreTor.BoltParameterLibrary.LoadFromJson.
    ''' </summary>
    Public Shared Sub ValidateBoltParameters(_Library As TglbLibrary, _Json As String)
        If Not String.Equals(Path.GetFileName(_Library.FilePath), "bolt_parameters.json", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim BoltLibrary As New AlreTor.BoltParameterLibrary()
        BoltLibrary.LoadFromJson(_Json)
    End Sub

    Public Shared Function IsKeyField(_Field As String) As Boolean
        Return String.Equals(_Field, "Name", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function BuildRowKey(_Library As TglbLibrary, _Group As TglbGroup, _Row As TglbRow) As String
        Dim KeyParts As New List(Of String)

        ' When all three bolt fields exist, a key is produced only if all three parts are
        ' non-empty. For example "ISO 4762", 8 and 12.5 give "iso_4762_8_12_5"; otherwise the
        ' result is empty.
        If _Library.Fields.Any(Function(f) String.Equals(f, "Standard type", StringComparison.OrdinalIgnoreCase)) _
            AndAlso _Library.Fields.Any(Function(f) String.Equals(f, "Diameter", StringComparison.OrdinalIgnoreCase)) _
            AndAlso _Library.Fields.Any(Function(f) String.Equals(f, "Kmax", StringComparison.OrdinalIgnoreCase)) Then
            For Each NumericField In {"Standard type", "Diameter", "Kmax"}
                Dim Part As String = FormatKeyPart(GetRowText(_Row, NumericField))
                If Not String.IsNullOrWhiteSpace(Part) Then
                    KeyParts.Add(Part)
                End If
            Next

            Return If(KeyParts.Count = 3, String.Join("_", KeyParts), String.Empty)
        End If

        ' Diameter is mandatory here. A Cylindric geometry (compared on trimmed raw text) adds L,
        ' which is required, and LF or the literal "no_LF": Diameter 10, L 40 and an empty LF give
        ' "10_40_no_LF". Any other geometry adds its formatted name, as in "10_conical".
        If _Library.Fields.Any(Function(f) String.Equals(f, "Diameter", StringComparison.OrdinalIgnoreCase)) Then
            Dim DiameterPart As String = FormatKeyPart(GetRowText(_Row, "Diameter"))
            If String.IsNullOrWhiteSpace(DiameterPart) Then
                Return String.Empty
            End If

            KeyParts.Add(DiameterPart)

            Dim GeometryType = GetRowText(_Row, "Geometry Type")
            If String.Equals(GeometryType, "Cylindric", StringComparison.OrdinalIgnoreCase) Then
                Dim lPart As String = FormatKeyPart(GetRowText(_Row, "L"))
                Dim lfPart As String = FormatKeyPart(GetRowText(_Row, "LF"))
                If String.IsNullOrWhiteSpace(lPart) Then
                    Return String.Empty
                End If

                KeyParts.Add(lPart)
                KeyParts.Add(If(String.IsNullOrWhiteSpace(lfPart), "no_LF", lfPart))
            Else
                Dim GeometryTypePart As String = FormatKeyPart(GeometryType)
                If Not String.IsNullOrWhiteSpace(GeometryTypePart) Then
                    KeyParts.Add(GeometryTypePart)
                End If
            End If

            Return String.Join("_", KeyParts)
        End If

        ' Fallback key: every field except Name and SelectionKey, in field order, skipping empty
        ' parts.
        For Each FieldName In _Library.Fields
            If IsKeyField(FieldName) OrElse String.Equals(FieldName, "SelectionKey", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim Part As String = FormatKeyPart(GetRowText(_Row, FieldName))
            If Not String.IsNullOrWhiteSpace(Part) Then
                KeyParts.Add(Part)
            End If
        Next

        Return String.Join("_", KeyParts)
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing row, a missing field or a null value, and trimmed text
    ''' otherwise.
    ''' </summary>
    Public Shared Function GetRowText(_Row As TglbRow, _FieldName As String) As String
        Dim Value As Object = Nothing
        If (_Row Is Nothing OrElse Not _Row.TryGetValue(_FieldName, Value) OrElse Value Is Nothing) Then
            Return String.Empty
        End If

        Return Value.ToString().Trim()
    End Function

    Public Shared Function FormatKeyPart(_Value As Object) As String
        If _Value Is Nothing Then
            Return String.Empty
        End If

        Dim Text = _Value.ToString().Trim()
        If String.IsNullOrWhiteSpace(Text) Then
            Return String.Empty
        End If

        ' Numeric text is reparsed, trying the current culture before the invariant one, and
        ' rewritten in invariant form. In a comma-decimal culture "2,5" therefore becomes "2.5"
        ' and later "2_5".
        Dim NumericValue As Decimal
        If (Decimal.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, NumericValue) _
                OrElse Decimal.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, NumericValue)) Then
            Text = NumericValue.ToString("G", CultureInfo.InvariantCulture)
        End If

        ' Starting as if after a separator means leading punctuation never produces an underscore.
        Dim Builder As New StringBuilder()
        Dim LastCharWasSeparator = True
        Dim LastCharWasLowerOrDigit = False

        For Each Character In Text
            If Char.IsLetterOrDigit(Character) Then
                ' Splits camel humps: in "HexHead" the second H follows a lowercase letter, giving
                ' "hex_head". Runs of capitals such as "ISO" stay together because an uppercase
                ' letter does not set LastCharWasLowerOrDigit.
                If Char.IsUpper(Character) AndAlso LastCharWasLowerOrDigit AndAlso Not LastCharWasSeparator Then
                    Builder.Append("_"c)
                End If

                Builder.Append(Char.ToLowerInvariant(Character))
                LastCharWasSeparator = False
                LastCharWasLowerOrDigit = Char.IsLower(Character) OrElse Char.IsDigit(Character)
            ElseIf Not LastCharWasSeparator AndAlso Builder.Length > 0 Then
                Builder.Append("_"c)
                LastCharWasSeparator = True
                LastCharWasLowerOrDigit = False
            End If
        Next

        Return Builder.ToString().Trim("_"c)
    End Function

    ''' <summary>
    ''' Numbers become Decimal when they fit; a value outside Decimal's range, such as 1e400, is
    ''' kept as its raw JSON text. Objects and arrays are cloned so they stay usable independently
    ''' of the parsed document.
    ''' </summary>
    Private Shared Function NormalizeValue(_Value As Object) As Object
        If _Value Is Nothing Then
            Return Nothing
        End If

        If TypeOf _Value Is JsonElement Then
            Dim JsonValue = CType(_Value, JsonElement)
            Select Case JsonValue.ValueKind
                Case JsonValueKind.Number
                    Dim NumberValue As Decimal
                    If JsonValue.TryGetDecimal(NumberValue) Then
                        Return NumberValue
                    End If

                    Return JsonValue.GetRawText()
                Case JsonValueKind.String
                    Return JsonValue.GetString()
                Case JsonValueKind.True, JsonValueKind.False
                    Return JsonValue.GetBoolean()
                Case JsonValueKind.Null, JsonValueKind.Undefined
                    Return Nothing
                Case Else
                    Return JsonValue.Clone()
            End Select
        End If

        Return _Value
    End Function

    ''' <summary>
    ''' Blank text becomes null, numeric text becomes Decimal, and "true" or "false" in any case
    ''' becomes Boolean. Non-string values, such as decimals from loading, are written unchanged.
    ''' </summary>
    Private Shared Function SerializeFieldValue(_Value As Object) As Object
        If _Value Is Nothing Then
            Return Nothing
        End If

        If TypeOf _Value Is String Then
            Dim Text = CStr(_Value)
            If String.IsNullOrWhiteSpace(Text) Then
                Return Nothing
            End If

            Dim NumericValue As Decimal
            If (Decimal.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, NumericValue) _
                    OrElse Decimal.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, NumericValue)) Then
                Return NumericValue
            End If

            Dim BooleanValue As Boolean
            If Boolean.TryParse(Text, BooleanValue) Then
                Return BooleanValue
            End If

            Return Text
        End If

        Return _Value
    End Function

End Class
End Namespace
