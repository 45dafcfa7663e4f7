' Loads a JSON table of angle data into memory and answers lookups by group and by a row key built
' from height, width and thickness. LoadFromFile parses the file and reads a list of field names,
' then a list of groups whose rows are keyed by one required field. It replaces all earlier data
' and rejects blank or duplicate group identifiers and row keys. TryGetBackmarks and the
' TryGetDecimal overloads read from that store, so LoadFromFile must run first; before it they
' find no group and return False. Row keys in the file must match the text BuildDimensionKey
' produces, or lookups fail.
Imports System.Web

Public Class AngleBackmarkLibrary

    ''' <summary>
    ''' Field names in file order, without blanks or exact duplicates; they decide which row
    ''' properties are kept.
    ''' </summary>
    Private ReadOnly _fields As New List(Of String)
    ''' <summary>
    ''' Group identifiers in the order they appear in the file.
    ''' </summary>
    Private ReadOnly _groupNames As New List(Of String)
    ''' <summary>
    ''' Maps group identifier to row key, row key to field name, and field name to raw value; group
    ''' and row lookups ignore case, as does each row's field map.
    ''' </summary>
    Private ReadOnly _data As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Fields As List(Of String)
        Get
            ' Returns a copy so callers cannot change the loaded field list; GroupNames does the
            ' same.
            Return _fields.ToList()
        End Get
    End Property

    Public ReadOnly Property GroupNames As List(Of String)
        Get
            Return _groupNames.ToList()
        End Get
    End Property

    Public Sub LoadFromFile(_FilePath As String)
        If Not IO.File.Exists(_FilePath) Then
            Throw New IO.FileNotFoundException(GetLocalizedText(3100), _FilePath)
        End If

        Dim jsonContent = IO.File.ReadAllText(_FilePath)
        ' Lifts the serializer's default length limit so large tables can be read; JSON objects
        ' come back as Dictionary(Of String, Object).
        Dim serializer = New Script.Serialization.JavaScriptSerializer() With {
            .MaxJsonLength = Integer.MaxValue
        }
        ' A root that is an array or a scalar fails the cast and is rejected here.
        Dim root = TryCast(serializer.DeserializeObject(jsonContent), Dictionary(Of String, Object))
        If root Is Nothing Then
            Throw New IO.InvalidDataException(GetLocalizedText(3101))
        End If

        ' Clearing happens only after the file is read and parsed, so a missing or non-object file
        ' keeps the earlier data; a failure from here on leaves whatever was loaded so far.
        _fields.Clear()
        _groupNames.Clear()
        _data.Clear()

        Dim fieldsToken As Object = Nothing
        If Not root.TryGetValue(GetLocalizedText(3102), fieldsToken) OrElse fieldsToken Is Nothing Then
            Throw New IO.InvalidDataException(GetLocalizedText(3103))
        End If

        ' Entries are converted to text, blank ones are skipped, and repeats are dropped with a
        ' case-sensitive comparison, unlike the case-insensitive row maps.
        For Each fieldItem In CType(fieldsToken, IEnumerable)
            Dim field = Convert.ToString(fieldItem, Globalization.CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(field) AndAlso Not _fields.Any(Function(f) String.Equals(f, field)) Then
                _fields.Add(field)
            End If
        Next

        ' The key field must be declared because each row's key is taken from the copied field
        ' values below.
        If Not _fields.Any(Function(f) String.Equals(f, GetLocalizedText(3109))) Then
            Throw New IO.InvalidDataException(GetLocalizedText(3104))
        End If

        Dim groupsToken As Object = Nothing
        If Not root.TryGetValue(GetLocalizedText(3105), groupsToken) OrElse groupsToken Is Nothing Then
            Throw New IO.InvalidDataException(GetLocalizedText(3106))
        End If

        ' Group items that are not JSON objects are skipped without error.
        For Each groupItem In CType(groupsToken, IEnumerable)
            Dim groupDict = TryCast(groupItem, Dictionary(Of String, Object))
            If groupDict Is Nothing Then Continue For

            Dim identifierToken As Object = Nothing
            If Not groupDict.TryGetValue(GetLocalizedText(3107), identifierToken) Then
                Throw New IO.InvalidDataException(GetLocalizedText(3116))
            End If

            Dim groupIdentifier = Convert.ToString(identifierToken, Globalization.CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(groupIdentifier) Then
                Throw New IO.InvalidDataException(GetLocalizedText(3117))
            End If

            ' The check is case-insensitive through the dictionary's comparer, so two identifiers
            ' differing only in case are rejected.
            If _data.ContainsKey(groupIdentifier) Then
                Throw New IO.InvalidDataException(String.Format(GetLocalizedText(3118), groupIdentifier))
            End If

            ' The group is stored before its rows are read, so a group without a rows entry still
            ' exists with no rows.
            Dim rowData As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
            _data(groupIdentifier) = rowData
            _groupNames.Add(groupIdentifier)

            Dim rowsToken As Object = Nothing
            If groupDict.TryGetValue(GetLocalizedText(3108), rowsToken) AndAlso rowsToken IsNot Nothing Then
                For Each rowItem In CType(rowsToken, IEnumerable)
                    Dim rowDict = TryCast(rowItem, Dictionary(Of String, Object))
                    If rowDict Is Nothing Then Continue For

                    ' Only fields named in the field list are copied; other properties in the row
                    ' are dropped, and a declared field absent from the row is simply not stored.
                    Dim rowStore As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each field In _fields
                        Dim value As Object = Nothing
                        If rowDict.TryGetValue(field, value) Then
                            rowStore(field) = value
                        End If
                    Next

                    Dim keyToken As Object = Nothing
                    If Not rowStore.TryGetValue(GetLocalizedText(3109), keyToken) OrElse keyToken Is Nothing Then
                        Throw New IO.InvalidDataException(String.Format(GetLocalizedText(3119), groupIdentifier))
                    End If

                    Dim rowKey = Convert.ToString(keyToken, Globalization.CultureInfo.InvariantCulture)
                    If String.IsNullOrWhiteSpace(rowKey) Then
                        Throw New IO.InvalidDataException(String.Format(GetLocalizedText(3120), groupIdentifier))
                    End If

                    ' Row keys must be unique within a group, ignoring case; the same key may
                    ' recur in another group.
                    If rowData.ContainsKey(rowKey) Then
                        Throw New IO.InvalidDataException(String.Format(GetLocalizedText(3121), rowKey, groupIdentifier))
                    End If

                    rowData(rowKey) = rowStore
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' On success fills the list with six values for the row matching the given dimensions, in the
    ''' order of the target field list.
    ''' </summary>
    Public Function TryGetBackmarks(_GroupName As String, _Height As Decimal, _Width As Decimal, _Thickness As Decimal, ByRef _Backmarks As List(Of Decimal)) As Boolean
        ' Assigned first so the caller gets an empty list, not Nothing, when the group or row is
        ' missing.
        _Backmarks = New List(Of Decimal)()

        Dim rowData As Dictionary(Of String, Dictionary(Of String, Object)) = Nothing
        If Not _data.TryGetValue(_GroupName, rowData) Then
            Return False
        End If

        Dim rowKey As String = BuildDimensionKey(_Height, _Width, _Thickness)
        Dim rowStore As Dictionary(Of String, Object) = Nothing
        If Not rowData.TryGetValue(rowKey, rowStore) Then
            Return False
        End If

        Dim targetFields As String() = {GetLocalizedText(3110), GetLocalizedText(3111), GetLocalizedText(3112), GetLocalizedText(3113), GetLocalizedText(3114), GetLocalizedText(3115)}
        For Each field In targetFields
            ' Reset on each pass because TryGetDecimal leaves the value untouched on failure; a
            ' missing or unparsable field therefore adds 0, and the method still returns True with
            ' six entries.
            Dim backmarkValue As Decimal = 0
            TryGetDecimal(_GroupName, rowKey, field, backmarkValue)
            _Backmarks.Add(backmarkValue)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds the row key from the dimensions and delegates to the string-key overload.
    ''' </summary>
    Public Function TryGetDecimal(_GroupName As String, _Height As Decimal, _Width As Decimal, _Thickness As Decimal, _FieldName As String, ByRef _Value As Decimal) As Boolean
        Return TryGetDecimal(_GroupName, BuildDimensionKey(_Height, _Width, _Thickness), _FieldName, _Value)
    End Function

    ''' <summary>
    ''' Returns False for an unknown group, an unknown row, a missing or null field, or text that
    ''' does not parse; _Value is changed only on success.
    ''' </summary>
    Public Function TryGetDecimal(_GroupName As String, _Key As String, _FieldName As String, ByRef _Value As Decimal) As Boolean
        Dim rowData As Dictionary(Of String, Dictionary(Of String, Object)) = Nothing
        If Not _data.TryGetValue(_GroupName, rowData) Then
            Return False
        End If

        Dim rowStore As Dictionary(Of String, Object) = Nothing
        If Not rowData.TryGetValue(_Key, rowStore) Then
            Return False
        End If

        Dim rawValue As Object = Nothing
        If Not rowStore.TryGetValue(_FieldName, rawValue) OrElse rawValue Is Nothing Then
            Return False
        End If

        ' Decimals are returned as they are; any other value goes through invariant text, so an
        ' Int32 45 becomes 45 and the string "12.5" becomes 12.5.
        If TypeOf rawValue Is Decimal Then
            _Value = CType(rawValue, Decimal)
            Return True
        End If

        Dim parsed As Decimal = 0
        ' NumberStyles.Any also accepts signs, thousands separators, currency symbols and
        ' exponents in invariant form.
        If Decimal.TryParse(Convert.ToString(rawValue, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, parsed) Then
            _Value = parsed
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Formats each dimension with the same numeric format and the invariant culture, then joins
    ''' them with a composite format, so keys do not depend on the current culture; row keys in the
    ''' file must be written in exactly this form to be found.
    ''' </summary>
    Private Function BuildDimensionKey(_Height As Decimal, _Width As Decimal, _Thickness As Decimal) As String
        Dim format = GetLocalizedText(3122)
        Return String.Format(format, _Height.ToString(GetLocalizedText(3123), Globalization.CultureInfo.InvariantCulture), _Width.ToString(GetLocalizedText(3123), Globalization.CultureInfo.InvariantCulture), _Thickness.ToString(GetLocalizedText(3123), Globalization.CultureInfo.InvariantCulture))
    End Function
End Class
