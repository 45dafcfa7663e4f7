' Stores one row as a case-insensitive map from field name to value. It raises a change
' notification only when a value actually changes, and it can recompute a derived key field after
' each change. BeginEdit snapshots the values so CancelEdit can restore them, and EndEdit keeps
' the edits.
Imports PatGen
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace BelneRex
    ''' <summary>
    ''' Arbitrary key/value dictionary with notification for UI
    ''' </summary>
    Public Class TglbRow
        Inherits ObservableObject
        Implements IEditableObject

        '' --- Properties

        ''' <summary>
        ''' Row field value
        ''' </summary>
        ''' <param name="_Field">Field/column name</param>
        ''' <returns>Value</returns>
        Default Public Property Item(_Field As String) As Object
            Get
                ' A missing field returns Nothing instead of throwing, because TryGetValue leaves
                ' the output at its default.
                Dim _Value As Object = Nothing
                Values.TryGetValue(_Field, _Value)
                Return _Value
            End Get
            Set(_Value As Object)
                Dim _OldValue As Object = Nothing
                ' The value is written when the field is new or differs by Object.Equals, so
                ' assigning an equal value raises no notification. Assigning Nothing to a missing
                ' field still adds it.
                If Not Values.TryGetValue(_Field, _OldValue) OrElse Not Object.Equals(_OldValue, _Value) Then
                    Values(_Field) = _Value
                    ' The builder runs after the new value is stored, so it sees that value. Its
                    ' result goes straight into Values, bypassing this setter, so it never
                    ' recurses.
                    If BuildKey IsNot Nothing Then Values(Resources2.ResourceStrings.alj()) = BuildKey(Me)
                    ' One notification is raised per accepted change, whether or not the key was
                    ' rebuilt.
                    NotifyPropertyChanged(Resources2.ResourceStrings.aMM())
                End If
            End Set
        End Property

        ''' <summary>
        ''' Try to get value
        ''' </summary>
        ''' <param name="_Field">Field/column name</param>
        ''' <param name="_Value">Value</param>
        ''' <returns>Result</returns>
        Public Shadows Function TryGetValue(_Field As String, ByRef _Value As Object) As Boolean
            Return Values.TryGetValue(_Field, _Value)
        End Function

        '' --- Constructors

        Public Sub New(Optional _BuildKey As Func(Of TglbRow, String) = Nothing)
            ' Lookups ignore case, so "Size" and "SIZE" address the same entry.
            Values = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            BuildKey = _BuildKey
        End Sub

        '' --- Private

        ''' <summary>
        ''' Row values
        ''' </summary>
        Private ReadOnly Values As Dictionary(Of String, Object)

        ''' <summary>
        ''' Key builder
        ''' </summary>
        Private ReadOnly BuildKey As Func(Of TglbRow, String)

        ''' <summary>
        ''' Backup values
        ''' </summary>
        Private Backup As Dictionary(Of String, Object)

        '' --- IEditableObject

        Public Sub BeginEdit() Implements IEditableObject.BeginEdit
            ' Only the first BeginEdit takes a snapshot, so repeated calls before EndEdit or
            ' CancelEdit keep the earliest copy. The copy is shallow, and it keeps
            ' case-insensitive lookup.
            If Backup Is Nothing Then Backup = New Dictionary(Of String, Object)(Values, StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' This does nothing without a prior BeginEdit. Otherwise it restores every snapshotted
        ''' field, including any built key, and drops fields added since.
        ''' </summary>
        Public Sub CancelEdit() Implements IEditableObject.CancelEdit
            If Backup IsNot Nothing Then
                ' The existing dictionary is refilled rather than replaced, because the field is
                ' ReadOnly.
                Values.Clear()
                For Each movingPair In Backup
                    Values.Add(movingPair.Key, movingPair.Value)
                Next
                Backup = Nothing
                NotifyPropertyChanged(Resources2.ResourceStrings.aMM())
            End If
        End Sub

        Public Sub EndEdit() Implements IEditableObject.EndEdit
            ' Dropping the snapshot keeps the current values, and a later CancelEdit then has
            ' nothing to restore.
            Backup = Nothing
        End Sub

    End Class
End Namespace
