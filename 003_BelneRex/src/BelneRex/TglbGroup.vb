Imports System.Collections.ObjectModel

Namespace BelneRex
    ''' <summary>
    ''' Group of rows
    ''' </summary>
    Public Class TglbGroup

        ''' <summary>
        ''' Group name
        ''' </summary>
        Property Name As String

        ''' <summary>
        ''' Group items
        ''' </summary>
        Property Items As New ObservableCollection(Of TglbRow)

    End Class
End Namespace
