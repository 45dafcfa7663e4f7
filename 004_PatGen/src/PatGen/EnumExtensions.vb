Imports System.ComponentModel
Imports System.Reflection

Namespace PatGen
''' <summary>
''' Enum display names and the field separator of the effective-length lines (read back by
''' AddEffecLenFromString, which splits on a tab).
''' </summary>
Public Module EnumExtensions
    Public Const EfLconFacSep As String = vbTab

    ''' <summary>The value's Description attribute, or its name when it has none.</summary>
    Public Function GetDescription(value As [Enum]) As String
        Dim field As FieldInfo = value.GetType().GetField(value.ToString())
        Dim attr = If(field Is Nothing, Nothing, field.GetCustomAttribute(Of DescriptionAttribute)())
        Return If(attr Is Nothing, value.ToString(), attr.Description)
    End Function
End Module
End Namespace
