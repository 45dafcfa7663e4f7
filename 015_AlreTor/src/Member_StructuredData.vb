' Provides WPF multi-value converters that turn several bound values into a Visibility or a unit
' label, and a set of member default values with a default colour table. Each converter reads its
' inputs by position in the values array. The visibility converters turn any exception into
' Collapsed. All three converters are one-way: ConvertBack either throws or returns Nothing.
' DefaultValues scales its base and top coordinates by the constructor's Factor.
Imports System.Windows
Imports System.Windows.Data

Public Class TG_BoolAndBool_To_Inverse_Visibility_MConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            ' With exactly three values, all three are combined. With any other count, only the
            ' first two are used. Fewer than two values throws, and the Catch turns that into
            ' Collapsed.
            If values.Length = 3 Then
                ' The values are Objects, so And is resolved late-bound; with Boolean inputs it
                ' acts as a logical And. Collapsed is returned only when every combined value is
                ' True.
                If values(0) And values(1) And values(2) Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Else
                If values(0) And values(1) Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            End If
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class TG_SwingsCondition_To_Visibility_MConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            ' Inputs are positional: swing text, a checked flag, and an enum value. A value that
            ' cannot be converted throws, and the Catch returns Collapsed.
            Dim strSwings As String = values(0)
            Dim isChecked As Boolean = values(1)
            Dim [ENum] As Object = values(2)
            ' The check on the runtime type name lets any third value that is not the expected
            ' enum type fall through to Collapsed.
            If [ENum].GetType.Name = gString17 Then
                If strSwings = gString18 Then
                    Return If([ENum] = Pat_Enums.ClearanceTypeEnum.Vstring, Visibility.Collapsed, Visibility.Visible)
                ElseIf strSwings = gString19 Then
                    ' When unchecked this branch always shows. When checked it follows the same
                    ' Vstring rule as the branch above.
                    Return If(isChecked, If([ENum] = Pat_Enums.ClearanceTypeEnum.Vstring, Visibility.Collapsed, Visibility.Visible), Visibility.Visible)
                End If
            End If
            ' Any swing text other than the two handled values ends up here.
            Return Visibility.Collapsed
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class TG_UnitSuffixMConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' If a text is provided on index 2, return it
        If values.Length >= 3 AndAlso Not values(2) Is Nothing Then
            Dim tmp As String = values(2).ToString
            If Not String.IsNullOrWhiteSpace(tmp) Then
                Return tmp
            End If
        End If
        ' A first value that is not a UnitCategory becomes 0 and goes to the Case Else label
        ' unless 0 matches a listed category.
        Dim U As UnitCategory = If(TypeOf values(0) Is UnitCategory, CInt(values(0)), 0)
        ' A missing second value, or one that is not a UnitSystemEnum, defaults to 1, so S is
        ' False. For example, Area with a UnitSystemEnum value of 2 gives gString42, while Area
        ' alone gives gString9.
        Dim S As Boolean = (If(values.Length > 1 AndAlso TypeOf values(1) Is Pat_Enums.UnitSystemEnum, CInt(values(1)), 1) = 2)
        Select Case U
            Case UnitCategory.Length
                Return If(S, gString40, gString7)
            Case UnitCategory.SmallLength
                Return If(S, gString41, gString8)
            Case UnitCategory.Area
                Return If(S, gString42, gString9)
            Case UnitCategory.Volume
                Return If(S, gString43, gString10)
            Case UnitCategory.LinearWeight
                Return If(S, gString44, gString11)
            Case UnitCategory.Mass
                Return If(S, gString45, gString12)
            Case UnitCategory.Weight
                Return If(S, gString46, gString13)
            Case Else
                Return gString4
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

End Class

Public Class DefaultValues

    Public Property BX As Decimal
    Public Property BY As Decimal
    Public Property BZ As Decimal
    Public Property TX As Decimal
    Public Property TY As Decimal
    Public Property TZ As Decimal

    Public Property GirdLenTran As Decimal
    Public Property GirdLenLong As Decimal

    Public Property KinkHeight As Decimal
    Public Property KinkWidth As Decimal

    Public Property UnequalDist As String
    Public Property IsLongDirection As Boolean
    Public Property IsBodySlopeAdded As Boolean
    Public Property BodySlopeNode As String
    Public Property BodySlopeFaceNode As String
    Public Property BodySlopeWidTran As Decimal
    Public Property BodySlopeHgtTran As Decimal
    Public Property BodySlopeWidLong As Decimal
    Public Property BodySlopeHgtLong As Decimal

    Public Property BWTLength As Decimal
    Public Property BWTHeight As Decimal
    Public Property P4Length As Decimal
    Public Property P4Height As Decimal
    Public Property BMHeight As Decimal
    Public Property BMHShift As Decimal
    Public Property strBWTH As String

    Public Property Projection As Decimal
    Public Property EndWidth As Decimal
    Public Property TipHeight As Decimal
    Public Property MSLength As Decimal
    Public Property MSOLength As Decimal
    Public Property MSHeight As Decimal
    Public Property MSOHeight As Decimal
    Public Property MSWidth As Decimal
    Public Property MSOWidth As Decimal

    Public Property BWbasedonTW As Boolean
    Public Property ArmInvert As Boolean
    Public Property IncPeakHgt As Decimal
    Public Property IncPeakWid As Decimal
    Public Property InsLen As Decimal

    ''' <summary>
    ''' The divisions are done in Double and then stored as Decimal. Factor 2 gives BX = BY = 2500
    ''' and TX = TY = TZ = 2000. Factor 0 yields infinity, which cannot be stored in a Decimal and
    ''' throws. Properties not set here keep their type defaults.
    ''' </summary>
    Public Sub New(ByVal Optional Factor As Decimal = 1)
        ArmInvert = False
        Me.BX = 5000 / CDbl(Factor)
        Me.BY = 5000 / CDbl(Factor)
        Me.BZ = 0
        Me.TX = 4000 / CDbl(Factor)
        Me.TY = 4000 / CDbl(Factor)
        Me.TZ = 4000 / CDbl(Factor)
        Me.UnequalDist = gString4
        Me.IsLongDirection = True
        Me.strBWTH = gString6
    End Sub

    ''' <summary>
    ''' The Item setter adds a missing key or overwrites an existing one, and entries with other
    ''' keys are left untouched. If two of the keys were equal, the later assignment would win.
    ''' </summary>
    Public Shared Sub SetDefaultMemberColors(ByRef ColorDict As Dictionary(Of String, String))
        ColorDict.Item(gString20) = gString21
        ColorDict.Item(gString22) = gString23
        ColorDict.Item(gString24) = gString23
        ColorDict.Item(gString25) = gString26
        ColorDict.Item(gString27) = gString23
        ColorDict.Item(gString28) = gString23
        ColorDict.Item(gString29) = gString30
        ColorDict.Item(gString31) = gString32
        ColorDict.Item(gString33) = gString26
        ColorDict.Item(gString34) = gString23
        ColorDict.Item(gString35) = gString21
        ColorDict.Item(gString36) = gString21
        ColorDict.Item(gString37) = gString26
        ColorDict.Item(gString38) = gString39
    End Sub
End Class
