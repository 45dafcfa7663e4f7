' Loads a JSON rule library into groups of rows keyed by each group's PrimaryKey and answers
' decimal lookups from those rows. LoadFromFile must run first, because it fills the shared field
' list, group-name list and row dictionary, and it keeps only the declared fields from each row.
' TryGetValue returns the Value of the first row whose Parameter matches. TryGetRangeValue returns
' the Value of the first matching row whose MinValue/MaxValue band holds the input. Both read rows
' through MatchParameter and TryGetDecimalField.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>
''' Reads connection design rules from JSON format and provides methods to retrieve parameter values.
''' </summary>
Public Class SpliceConnectionLibrary

#Region "Private fields"
    ''' <summary>
    ''' Field names in the order the JSON lists them; only these keys survive into stored rows.
    ''' </summary>
    Private ReadOnly _Fields As New List(Of String)
    Private ReadOnly _GroupNames As New List(Of String)
    ''' <summary>
    ''' Rows for each group; group lookup ignores case, so 'A1' and 'a1' name the same group.
    ''' </summary>
    Private ReadOnly _ValueGroups As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
#End Region

#Region "Publics properties"

    ''' <summary>
    ''' Returns a copy, so callers cannot change the loaded field list.
    ''' </summary>
    Public ReadOnly Property Fields() As List(Of String)
        Get
            Return _Fields.ToList
        End Get
    End Property

    Public ReadOnly Property GroupNames() As List(Of String)
        Get
            Return _GroupNames.ToList
        End Get
    End Property

#End Region


#Region "Public methods"
    ''' <summary>
    ''' Throws FileNotFoundException for a missing file and InvalidDataException for a structural
    ''' error; group and value entries that are not JSON objects are skipped without error.
    ''' </summary>
    Public Sub LoadFromFile(ByVal _FilePath As String)
        If Not File.Exists(_FilePath) Then
            Throw New FileNotFoundException("Connection library file not found.", _FilePath)
        End If

        Dim _JsonText As String = File.ReadAllText(_FilePath)
        ' Lifting MaxJsonLength lets large library files deserialize instead of failing the
        ' serializer's default length limit.
        Dim _Serializer As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Dim _Root As Dictionary(Of String, Object) = TryCast(_Serializer.DeserializeObject(_JsonText), Dictionary(Of String, Object))
        If _Root Is Nothing Then
            Throw New InvalidDataException("Connection library JSON root is invalid.")
        End If

        ' Clearing happens only after the root has parsed, so a missing file or a non-object root
        ' leaves the earlier load intact.
        _Fields.Clear()
        _GroupNames.Clear()
        _ValueGroups.Clear()

        Dim _FieldList As Object = Nothing
        If Not _Root.TryGetValue("fields", _FieldList) OrElse _FieldList Is Nothing Then
            Throw New InvalidDataException("Connection library JSON does not contain 'fields'.")
        End If

        For Each _Field In CType(_FieldList, IEnumerable)
            Dim _FieldName As String = Convert.ToString(_Field, Globalization.CultureInfo.InvariantCulture)
            ' Blank names and exact duplicates are dropped; the duplicate check is case-sensitive,
            ' so 'Value' and 'value' would both be kept.
            If Not String.IsNullOrWhiteSpace(_FieldName) AndAlso Not _Fields.Any(Function(Item) String.Equals(Item, _FieldName)) Then
                _Fields.Add(_FieldName)
            End If
        Next

        ' Required because rows are filtered down to declared fields; without it no row could keep
        ' its Parameter, and every value entry would fail the check below.
        If Not _Fields.Any(Function(Item) String.Equals(Item, "Parameter")) Then
            Throw New InvalidDataException("Connection library JSON fields must contain 'Parameter'.")
        End If

        Dim _GroupList As Object = Nothing
        If Not _Root.TryGetValue("groups", _GroupList) OrElse _GroupList Is Nothing Then
            Throw New InvalidDataException("Connection library JSON does not contain 'groups'.")
        End If

        For Each _GroupNode In CType(_GroupList, IEnumerable)
            Dim _Group As Dictionary(Of String, Object) = TryCast(_GroupNode, Dictionary(Of String, Object))
            If _Group Is Nothing Then Continue For

            Dim _PrimaryKey As Object = Nothing
            If Not _Group.TryGetValue("PrimaryKey", _PrimaryKey) Then
                Throw New InvalidDataException("Connection library JSON group entries must contain 'PrimaryKey'.")
            End If

            Dim _GroupName As String = Convert.ToString(_PrimaryKey, Globalization.CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(_GroupName) Then
                Throw New InvalidDataException("Connection library JSON group entries must have a non-empty PrimaryKey.")
            End If

            ' Compared ignoring case, so keys that differ only in case count as duplicates.
            If _ValueGroups.ContainsKey(_GroupName) Then
                Throw New InvalidDataException($"Connection library JSON contains duplicate group 'PrimaryKey' value '{_GroupName}'.")
            End If

            Dim _ValueList As New List(Of Dictionary(Of String, Object))()
            Dim _ParameterList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' The group is registered before its values are read, so a group with no 'values' node
            ' still appears, with an empty row list.
            _ValueGroups(_GroupName) = _ValueList
            _GroupNames.Add(_GroupName)

            Dim _ValuesNode As Object = Nothing
            If _Group.TryGetValue("values", _ValuesNode) AndAlso _ValuesNode IsNot Nothing Then
                For Each _ValueNode In CType(_ValuesNode, IEnumerable)
                    Dim _Value As Dictionary(Of String, Object) = TryCast(_ValueNode, Dictionary(Of String, Object))
                    If _Value Is Nothing Then Continue For

                    ' Keeps only declared fields; other keys in the entry are discarded, and a
                    ' declared field missing from the entry is simply absent from the row.
                    Dim _FilteredValue As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each _Field In _Fields
                        Dim _FieldValue As Object = Nothing
                        If _Value.TryGetValue(_Field, _FieldValue) Then
                            _FilteredValue(_Field) = _FieldValue
                        End If
                    Next

                    Dim _ParameterNameNode As Object = Nothing
                    If Not _FilteredValue.TryGetValue("Parameter", _ParameterNameNode) OrElse _ParameterNameNode Is Nothing Then
                        Throw New InvalidDataException($"Connection library JSON group '{_GroupName}' contains a value without 'Parameter'.")
                    End If

                    Dim _ParameterName As String = Convert.ToString(_ParameterNameNode, Globalization.CultureInfo.InvariantCulture)
                    If String.IsNullOrWhiteSpace(_ParameterName) Then
                        Throw New InvalidDataException($"Connection library JSON group '{_GroupName}' contains a value with an empty 'Parameter'.")
                    End If

                    ' HashSet.Add returns False for a name already seen in this group, ignoring
                    ' case; the same Parameter may repeat in different groups.
                    If Not _ParameterList.Add(_ParameterName) Then
                        Throw New InvalidDataException($"Connection library JSON contains duplicate Parameter '{_ParameterName}' in group '{_GroupName}'.")
                    End If

                    _ValueList.Add(_FilteredValue)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False when the group is unknown or when no matching row's band holds the input; if
    ''' the first row whose band holds the input has no readable Value, it returns False without
    ''' trying later rows.
    ''' </summary>
    Public Function TryGetRangeValue(ByVal _GroupName As String, ByVal _Parameter As String, ByVal _InputValue As Decimal, ByRef _Value As Decimal) As Boolean
        _Value = 0D

        Dim _ValueList As List(Of Dictionary(Of String, Object)) = Nothing
        If Not _ValueGroups.TryGetValue(_GroupName, _ValueList) Then Return False

        For Each _Row In _ValueList
            If Not MatchParameter(_Row, _Parameter) Then Continue For

            ' A missing or unparseable bound leaves the band open on that side.
            Dim _MinValue As Decimal = Decimal.MinValue
            Dim _MaxValue As Decimal = Decimal.MaxValue
            Dim _ValueTemp As Decimal = 0D
            If TryGetDecimalField(_Row, "MinValue", _ValueTemp) Then _MinValue = _ValueTemp
            If TryGetDecimalField(_Row, "MaxValue", _ValueTemp) Then _MaxValue = _ValueTemp

            ' The lower bound is inclusive and the upper bound exclusive: with MinValue 0 and
            ' MaxValue 10, inputs 0 and 9.99 match but 10 does not, so adjacent bands 0-10 and
            ' 10-20 never both match.
            If _InputValue >= _MinValue AndAlso _InputValue < _MaxValue Then
                Return TryGetDecimalField(_Row, "Value", _Value)
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Takes the first row whose Parameter matches and ignores any range fields; returns False for
    ''' an unknown group, for no match, or for a Value that cannot be read as a decimal.
    ''' </summary>
    Public Function TryGetValue(ByVal _GroupName As String, ByVal _Parameter As String, ByRef _Value As Decimal) As Boolean
        _Value = 0D

        Dim _ValueList As List(Of Dictionary(Of String, Object)) = Nothing
        If Not _ValueGroups.TryGetValue(_GroupName, _ValueList) Then Return False

        For Each _Row In _ValueList
            If MatchParameter(_Row, _Parameter) Then
                Return TryGetDecimalField(_Row, "Value", _Value)
            End If
        Next

        Return False
    End Function
#End Region


#Region "Private methods"
    Private Function MatchParameter(ByVal _Row As Dictionary(Of String, Object), ByVal _Parameter As String) As Boolean
        Dim _ParameterObject As Object = Nothing
        If _Row Is Nothing OrElse Not _Row.TryGetValue("Parameter", _ParameterObject) OrElse _ParameterObject Is Nothing Then Return False

        ' Ordinal, case-sensitive comparison, even though duplicate Parameters were rejected
        ' ignoring case during loading.
        Return String.Equals(Convert.ToString(_ParameterObject, Globalization.CultureInfo.InvariantCulture), _Parameter)
    End Function

    Private Function TryGetDecimalField(ByVal _Row As Dictionary(Of String, Object), ByVal _FieldName As String, ByRef _Value As Decimal) As Boolean
        _Value = 0D

        Dim _Temp As Object = Nothing
        If _Row Is Nothing OrElse Not _Row.TryGetValue(_FieldName, _Temp) OrElse _Temp Is Nothing Then Return False

        ' Decimal values are used directly; anything else, such as integer, double or string
        ' values, is converted to invariant text and parsed.
        If TypeOf _Temp Is Decimal Then
            _Value = CDec(_Temp)
            Return True
        End If

        ' NumberStyles.Any accepts signs, thousands separators, exponents and the invariant
        ' currency symbol; text that still fails to parse leaves _Value at 0 and returns False.
        Return Decimal.TryParse(Convert.ToString(_Temp, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, _Value)
    End Function
#End Region
End Class
