' Groups related values into four small generic holders so callers can pass them around as one
' object. Each constructor copies its arguments into settable properties. Each ToString hands
' those properties, in declaration order, to a composite format string fetched from the resource
' accessor, so the text shown depends on that resource. The DebuggerDisplay attributes give a
' separate, fixed view in the debugger. The classes share no state and need no call order beyond
' construction.
Namespace RuleCatalog

    ''' <summary>
    ''' Pairs a key of any type with an operations value; both are generic, so nothing here converts
    ''' or validates them.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("VariantKey={VariantKey}, Operations={Operations}")>
    Friend NotInheritable Class VariantEntry(Of TKey, TOperations)

#Region "Properties"

        Public Property VariantKey As TKey

        Public Property Operations As TOperations

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Properties have public setters, so values given here can be replaced later by any code
        ''' in the assembly.
        ''' </summary>
        Public Sub New(ByVal variantKey As TKey, ByVal operations As TOperations)
            Me.VariantKey = variantKey
            Me.Operations = operations

        End Sub

#End Region

#Region "Overrides"

        Public Overrides Function ToString() As String

            ' The resource format string receives VariantKey as {0} and Operations as {1}; a
            ' placeholder index above 1 makes String.Format throw a FormatException.
            Return String.Format(Resources2.ResourceStrings.VrntKy(), VariantKey, Operations)

        End Function

#End Region
    End Class

    ''' <summary>
    ''' Holds eighteen independently typed values in one object; the debugger view lists only the
    ''' first four and ends with an ellipsis.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("FullBody={FullBody}, FullExt={FullExt}, FullBeam={FullBeam}, FullArms={FullArms}, ...")>
    Friend NotInheritable Class ModelSnapshot(Of TFullBody, TFullExt, TFullBeam, TFullArms, TFullInclined, TFullNonDia, TBody, TNonDia, TBeam, TArms, TInclined, TExt, TReloadMs, THeadersMs, TCategorizeMs, TSortMs, TWorkMs, TPanelCount)

#Region "Properties"

        Public Property FullBody As TFullBody

        Public Property FullExt As TFullExt

        Public Property FullBeam As TFullBeam

        Public Property FullArms As TFullArms

        Public Property FullInclined As TFullInclined

        Public Property FullNonDia As TFullNonDia

        Public Property Body As TBody

        Public Property NonDia As TNonDia

        Public Property Beam As TBeam

        Public Property Arms As TArms

        Public Property Inclined As TInclined

        Public Property Ext As TExt

        Public Property ReloadMs As TReloadMs

        Public Property HeadersMs As THeadersMs

        Public Property CategorizeMs As TCategorizeMs

        Public Property SortMs As TSortMs

        Public Property WorkMs As TWorkMs

        Public Property PanelCount As TPanelCount

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Arguments are positional and map one to one onto the properties in the same order. When
        ''' two type parameters are bound to the same type, swapping those arguments still compiles
        ''' and stores the values in the wrong properties.
        ''' </summary>
        Public Sub New(ByVal fullBody As TFullBody, ByVal fullExt As TFullExt, ByVal fullBeam As TFullBeam, ByVal fullArms As TFullArms, ByVal fullInclined As TFullInclined, ByVal fullNonDia As TFullNonDia, ByVal body As TBody, ByVal nonDia As TNonDia, ByVal beam As TBeam, ByVal arms As TArms, ByVal inclined As TInclined, ByVal ext As TExt, ByVal reloadMs As TReloadMs, ByVal headersMs As THeadersMs, ByVal categorizeMs As TCategorizeMs, ByVal sortMs As TSortMs, ByVal workMs As TWorkMs, ByVal panelCount As TPanelCount)
            Me.FullBody = fullBody
            Me.FullExt = fullExt
            Me.FullBeam = fullBeam
            Me.FullArms = fullArms
            Me.FullInclined = fullInclined
            Me.FullNonDia = fullNonDia
            Me.Body = body
            Me.NonDia = nonDia
            Me.Beam = beam
            Me.Arms = arms
            Me.Inclined = inclined
            Me.Ext = ext
            Me.ReloadMs = reloadMs
            Me.HeadersMs = headersMs
            Me.CategorizeMs = categorizeMs
            Me.SortMs = sortMs
            Me.WorkMs = workMs
            Me.PanelCount = panelCount

        End Sub

#End Region

#Region "Overrides"

        Public Overrides Function ToString() As String

            ' Indices {0} through {17} follow property declaration order, so FullBody is {0} and
            ' PanelCount is {17}.
            Return String.Format(Resources2.ResourceStrings.TwrSgm(), FullBody, FullExt, FullBeam, FullArms, FullInclined, FullNonDia, Body, NonDia, Beam, Arms, Inclined, Ext, ReloadMs, HeadersMs, CategorizeMs, SortMs, WorkMs, PanelCount)

        End Function

#End Region
    End Class

    <System.Diagnostics.DebuggerDisplay("Member={Member}, Length={Length}")>
    Friend NotInheritable Class NamedLength(Of TMember, TLength)

#Region "Properties"

        Public Property Member As TMember

        Public Property Length As TLength

#End Region

#Region "Constructors"

        Public Sub New(ByVal member As TMember, ByVal length As TLength)
            Me.Member = member
            Me.Length = length

        End Sub

#End Region

#Region "Overrides"

        Public Overrides Function ToString() As String

            ' Member is {0} and Length is {1} in the resource format string.
            Return String.Format(Resources2.ResourceStrings.TDlMbr(), Member, Length)

        End Function

#End Region
    End Class

    ''' <summary>
    ''' Records a cell together with its row and field index; all three stay settable after
    ''' construction.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("Cell={Cell}, Row={Row}, FieldIndex={FieldIndex}")>
    Friend NotInheritable Class CellLocation(Of TCell, TRow, TFieldIndex)
        Public Property Cell As TCell
        Public Property Row As TRow
        Public Property FieldIndex As TFieldIndex
        Public Sub New(cell As TCell, row As TRow, fieldIndex As TFieldIndex)
            Me.Cell = cell
            Me.Row = row
            Me.FieldIndex = fieldIndex
        End Sub
        Public Overrides Function ToString() As String
            ' Cell, Row and FieldIndex become {0}, {1} and {2}, in that order.
            Return String.Format(Resources2.ResourceStrings.XclTblObj(), Cell, Row, FieldIndex)
        End Function
    End Class

End Namespace
