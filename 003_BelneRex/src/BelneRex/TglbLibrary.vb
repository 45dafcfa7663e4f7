' Holds one library's file path, display name, type, version, list of field names and observable
' row groups, plus whichever group is currently selected.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace BelneRex
    ''' <summary>
    ''' Tekla Global Bolt library
    ''' </summary>
    Public Class TglbLibrary

        Property DisplayName As String

        Property FilePath As String

        Property LibraryType As String

        Property Version As Integer

        Property Fields As New List(Of String)

        Property Groups As New ObservableCollection(Of TglbGroup)

        Property SelectedGroup As TglbGroup
    End Class
End Namespace
