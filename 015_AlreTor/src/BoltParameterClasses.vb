' Holds a catalog of bolt dimension rows loaded from a versioned JSON document and answers lookups
' by nominal diameter. LoadFromJson parses and validates the whole document into a new dictionary.
' It builds each row through the BoltParameters constructor so the dimension rules apply, and only
' then swaps the result in as the live catalog. Resolve returns the stored row for a diameter, or
' a generated fallback row marked as not defined when none exists. Signature renders the live
' catalog in diameter order as JSON text so two catalogs can be compared.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Web.Script.Serialization

''' <summary>
''' Single immutable bolt parameter row from the catalog.
''' </summary>
Public NotInheritable Class BoltParameters
    Public ReadOnly Property Label As String
    Public ReadOnly Property Diameter As Decimal
    Public ReadOnly Property HoleDiameter As Decimal
    Public ReadOnly Property RolledEdgeDistance As Decimal
    Public ReadOnly Property ShearEdgeDistance As Decimal
    Public ReadOnly Property Pitch As Decimal
    Public ReadOnly Property OperationalDistance As Decimal
    ''' <summary>
    ''' CreateFallback sets this False, and LoadFromJson always passes True.
    ''' </summary>
    Public ReadOnly Property IsDefined As Boolean

    ''' <summary>
    ''' Validation runs only when _IsDefined is True, so an undefined row may carry an empty label
    ''' or zero or negative sizes. A null label becomes empty before trimming, so ' M12 ' is stored
    ''' as 'M12'.
    ''' </summary>
    Public Sub New(_Label As String,
                   _Diameter As Decimal,
                   _HoleDiameter As Decimal,
                   _RolledEdgeDistance As Decimal,
                   _ShearEdgeDistance As Decimal,
                   _Pitch As Decimal,
                   _OperationalDistance As Decimal,
                   Optional _IsDefined As Boolean = True)

        If _IsDefined Then
            If String.IsNullOrWhiteSpace(_Label) Then
                Throw New ArgumentException("Bolt label cannot be null or empty.", NameOf(_Label))
            End If
            ' Zero is rejected as well as negatives; every dimension must be strictly positive.
            If _Diameter <= 0D OrElse _HoleDiameter <= 0D OrElse _RolledEdgeDistance <= 0D OrElse
               _ShearEdgeDistance <= 0D OrElse _Pitch <= 0D OrElse _OperationalDistance <= 0D Then
                Throw New ArgumentException("Bolt dimensions must all be positive.")
            End If
            ' Equal hole and bolt diameters pass; only a smaller hole fails.
            If _HoleDiameter < _Diameter Then
                Throw New ArgumentException("Bolt hole diameter cannot be smaller than the nominal bolt diameter.")
            End If
        End If

        _Label = If(_Label, String.Empty)
        Label = _Label.Trim()
        Diameter = _Diameter
        HoleDiameter = _HoleDiameter
        RolledEdgeDistance = _RolledEdgeDistance
        ShearEdgeDistance = _ShearEdgeDistance
        Pitch = _Pitch
        OperationalDistance = _OperationalDistance
        IsDefined = _IsDefined
    End Sub

    ''' <summary>
    ''' Derives every size from the diameter: hole is diameter plus 1.5, edge and operational
    ''' distances are 1.5 times it, and pitch is 2.5 times it. For 12D this gives label Generic_M12,
    ''' hole 13.5, edges 18, pitch 30 and operational 18. The row is undefined, so it bypasses
    ''' validation even for zero or negative input.
    ''' </summary>
    Public Shared Function CreateFallback(_Diameter As Decimal) As BoltParameters
        Return New BoltParameters(
            "Generic_M" & _Diameter.ToString(CultureInfo.InvariantCulture),
            _Diameter,
            _Diameter + 1.5D,
            _Diameter * 1.5D,
            _Diameter * 1.5D,
            _Diameter * 2.5D,
            _Diameter * 1.5D,
            False)
    End Function
End Class

''' <summary>
''' Thread-safe bolt parameter catalog keyed by nominal bolt diameter.
''' </summary>
Public NotInheritable Class BoltParameterLibrary
    ''' <summary>
    ''' Label comes first, then the six numeric fields in the order the constructor takes them. The
    ''' loader relies on that order when it indexes parsed values, and the signature relies on it
    ''' when it lays out each row.
    ''' </summary>
    Private Shared ReadOnly ColumnOrder As String() = New String() {
        "Label",
        "Diameter",
        "HoleDiameter",
        "RolledEdgeDistance",
        "ShearEdgeDistance",
        "Pitch",
        "OperationalDistance"
    }

    ''' <summary>
    ''' Only ever replaced as a whole by LoadFromJson, so a reader sees either the previous or the
    ''' new complete catalog. It starts empty, so Resolve returns fallbacks until a load succeeds.
    ''' </summary>
    Private _BoltParametersByDiameter As Dictionary(Of Decimal, BoltParameters) = New Dictionary(Of Decimal, BoltParameters)()

    ''' <summary>
    ''' Stable signature of the catalog contents. Any catalog change yields a different value.
    ''' </summary>
    Public ReadOnly Property Signature As String
        Get
            ' Sorting by diameter makes the text independent of dictionary insertion order, and
            ' invariant formatting makes it independent of the current culture. IsDefined is not
            ' part of a row.
            Dim _SortedEntries As IOrderedEnumerable(Of KeyValuePair(Of Decimal, BoltParameters)) = _BoltParametersByDiameter.OrderBy(Function(_Entry) _Entry.Key)
            Dim _Rows As String()() = _SortedEntries.Select(Function(_Entry) New String() {
                _Entry.Value.Label,
                _Entry.Value.Diameter.ToString(CultureInfo.InvariantCulture),
                _Entry.Value.HoleDiameter.ToString(CultureInfo.InvariantCulture),
                _Entry.Value.RolledEdgeDistance.ToString(CultureInfo.InvariantCulture),
                _Entry.Value.ShearEdgeDistance.ToString(CultureInfo.InvariantCulture),
                _Entry.Value.Pitch.ToString(CultureInfo.InvariantCulture),
                _Entry.Value.OperationalDistance.ToString(CultureInfo.InvariantCulture)
            }).ToArray()

            Dim _Serializer As New JavaScriptSerializer()
            Return _Serializer.Serialize(_Rows)
        End Get
    End Property

    Public Sub LoadFromFile(_FilePath As String)
        ' Reads the whole file as text; file errors from File.ReadAllText propagate unchanged.
        LoadFromJson(File.ReadAllText(_FilePath))
    End Sub

    Public Sub LoadFromJson(_Json As String)
        Dim _Serializer As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Dim _TopLevelDictionary As Dictionary(Of String, Object)
        Try
            ' A top-level JSON array or scalar makes TryCast return Nothing, which the next check
            ' handles. Malformed text throws ArgumentException, which is rewrapped so callers
            ' catch a single InvalidDataException type.
            _TopLevelDictionary = TryCast(_Serializer.DeserializeObject(_Json), Dictionary(Of String, Object))
        Catch _Ex As ArgumentException
            Throw New InvalidDataException("Bolt parameters JSON is invalid.", _Ex)
        End Try

        If _TopLevelDictionary Is Nothing Then
            Throw New InvalidDataException("Bolt parameters JSON must contain a top-level object.")
        End If

        Dim _VersionValue As Object = Nothing
        Dim _VersionNumber As Decimal
        ' Version is parsed from its invariant text, so 1, 1.0 and the string "1" are all
        ' accepted. A missing value, an unparsable one or any value other than 1 is rejected.
        If Not _TopLevelDictionary.TryGetValue("Version", _VersionValue) OrElse
           Not Decimal.TryParse(Convert.ToString(_VersionValue, CultureInfo.InvariantCulture),
                                System.Globalization.NumberStyles.Float,
                                CultureInfo.InvariantCulture,
                                _VersionNumber) OrElse
           _VersionNumber <> 1D Then
            Throw New InvalidDataException("Bolt parameters JSON has an unsupported version; expected version 1.")
        End If

        Dim _ColumnOrderValue As Object = Nothing
        If Not _TopLevelDictionary.TryGetValue("ColumnOrder", _ColumnOrderValue) OrElse Not TypeOf _ColumnOrderValue Is Object() Then
            Throw New InvalidDataException("Bolt parameters JSON must define a column order array.")
        End If

        ' Non-string items are dropped. Each required name must appear, matched case-sensitively,
        ' while extra names and their order are not checked. Cells are read by key later, so the
        ' order in the file has no effect.
        Dim _CustomColumnOrder As List(Of String) = (DirectCast(_ColumnOrderValue, Object())).OfType(Of String)().ToList()
        If ColumnOrder.Any(Function(_ColumnName) Not _CustomColumnOrder.Contains(_ColumnName, StringComparer.Ordinal)) Then
            Throw New InvalidDataException("Bolt parameters ColumnOrder entries must be unique.")
        End If

        Dim _EntriesValue As Object = Nothing
        If Not _TopLevelDictionary.TryGetValue("Entries", _EntriesValue) OrElse Not TypeOf _EntriesValue Is Object() Then
            Throw New InvalidDataException("Bolt parameters JSON must define an entries array.")
        End If

        ' Kept apart from the live catalog so any failure below leaves the previous catalog in
        ' place.
        Dim _LoadedCatalog As New Dictionary(Of Decimal, BoltParameters)()
        ' Entry labels are compared ignoring case, so 'M12' and 'm12' count as duplicates; cell
        ' labels are not tracked here.
        Dim _SeenLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each _EntryToken As Object In DirectCast(_EntriesValue, Object())
            Dim _EntryDictionary As Dictionary(Of String, Object) = TryCast(_EntryToken, Dictionary(Of String, Object))
            Dim _LabelToken As Object = Nothing
            If _EntryDictionary Is Nothing OrElse Not _EntryDictionary.TryGetValue("Label", _LabelToken) _
                    OrElse Not TypeOf _LabelToken Is String OrElse String.IsNullOrWhiteSpace(CType(_LabelToken, String)) Then
                Throw New InvalidDataException("Every bolt parameters entry must define a non-empty label.")
            End If

            Dim _Label As String = CType(_LabelToken, String).Trim()
            If Not _SeenLabels.Add(_Label) Then
                Throw New InvalidDataException($"Bolt parameters JSON contains duplicate label '{_Label}'.")
            End If

            Dim _Cells As Object = Nothing
            If Not _EntryDictionary.TryGetValue("Cells", _Cells) OrElse Not TypeOf _Cells Is Object() Then
                Throw New InvalidDataException($"Bolt parameters entry '{_Label}' must define a cell object.")
            End If

            ' Each cell object becomes one catalog row, and an entry may hold several cells or
            ' none.
            For Each _CellItem As Object In DirectCast(_Cells, Object())
                Dim _CellDictionary As Dictionary(Of String, Object) = TryCast(_CellItem, Dictionary(Of String, Object))
                If _CellDictionary Is Nothing Then
                    Throw New InvalidDataException($"Bolt parameters entry '{_Label}' must define a cell object.")
                End If

                Dim _CellLabelToken As Object = Nothing
                If Not _CellDictionary.TryGetValue("Label", _CellLabelToken) _
                        OrElse Not TypeOf _CellLabelToken Is String OrElse String.IsNullOrWhiteSpace(CType(_CellLabelToken, String)) Then
                    Throw New InvalidDataException($"Bolt parameters entry '{_Label}' must define a Cells.Label value.")
                End If

                Dim _CellLabel As String = CType(_CellLabelToken, String).Trim()
                Dim _Values As New List(Of Decimal)()
                ' Skip(1) drops Label, so _Values ends up as Diameter, HoleDiameter,
                ' RolledEdgeDistance, ShearEdgeDistance, Pitch, OperationalDistance, matching the
                ' constructor arguments used below.
                For Each _ColumnName As String In ColumnOrder.Skip(1)
                    Dim _CellToken As Object = Nothing
                    Dim _CellValue As Decimal
                    ' Values are parsed from their invariant text, so both numbers and numeric
                    ' strings such as "12.5" parse, and NumberStyles.Float allows exponents.
                    ' Booleans are rejected explicitly, and a missing key or a null value fails as
                    ' well.
                    If Not _CellDictionary.TryGetValue(_ColumnName, _CellToken) OrElse _CellToken Is Nothing OrElse
                       TypeOf _CellToken Is Boolean OrElse
                       Not Decimal.TryParse(Convert.ToString(_CellToken, CultureInfo.InvariantCulture),
                                            System.Globalization.NumberStyles.Float,
                                            CultureInfo.InvariantCulture,
                                            _CellValue) Then
                        Throw New InvalidDataException($"Bolt parameters entry '{_CellLabel}' contains an invalid value for '{_ColumnName}'.")
                    End If
                    _Values.Add(_CellValue)
                Next

                Dim _Row As BoltParameters
                Try
                    ' Construction applies the positivity and hole-size rules, and any
                    ' ArgumentException it throws is rewrapped with the cell label.
                    _Row = New BoltParameters(_CellLabel, _Values(0), _Values(1), _Values(2), _Values(3), _Values(4), _Values(5), True)
                Catch _Ex As ArgumentException
                    Throw New InvalidDataException($"Bolt parameters entry '{_CellLabel}' is invalid: {_Ex.Message}", _Ex)
                End Try

                ' Diameter is the lookup key, so two cells with the same diameter are refused even
                ' when they sit in different entries.
                If _LoadedCatalog.ContainsKey(_Row.Diameter) Then
                    Throw New InvalidDataException($"Bolt parameters JSON contains duplicate diameter '{_Row.Diameter.ToString(CultureInfo.InvariantCulture)}'.")
                End If
                _LoadedCatalog.Add(_Row.Diameter, _Row)
            Next
        Next

        ' Checked against entry labels only, ignoring case.
        If Not _SeenLabels.Contains("Generic_M04") Then
            Throw New InvalidDataException("Bolt parameters JSON must define the fallback bolt label 'Generic_M04'.")
        End If

        ' Publishes the fully validated catalog with a single reference swap, and the old
        ' dictionary is dropped.
        Interlocked.Exchange(_BoltParametersByDiameter, _LoadedCatalog)
    End Sub

    ''' <summary>
    ''' Looks up an exact decimal key, and decimal equality ignores trailing zeros, so 12 and 12.0
    ''' find the same row. A miss returns a new undefined fallback that is not added to the catalog.
    ''' </summary>
    Public Function Resolve(_Diameter As Decimal) As BoltParameters
        Dim _Row As BoltParameters = Nothing
        If _BoltParametersByDiameter.TryGetValue(_Diameter, _Row) Then
            Return _Row
        End If
        Return BoltParameters.CreateFallback(_Diameter)
    End Function
End Class
