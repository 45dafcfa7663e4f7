Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace PatGen
''' <summary>
''' An ObservableCollection that Reset refills in one go, raising a single Reset notification.
''' </summary>
Public Class ObservableCollectionFast(Of T)
    Inherits ObservableCollection(Of T)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of T))
        MyBase.New(items)
    End Sub

    ''' <summary>Appends the items, raising a single Reset notification.</summary>
    Public Sub AddRange(items As IEnumerable(Of T))
        Reset(Me.Items.Concat(If(items, Enumerable.Empty(Of T)())).ToList())
    End Sub

    ''' <summary>Replaces all items with the given ones (Nothing empties the collection).</summary>
    Public Overloads Sub Reset(items As IEnumerable(Of T))
        CheckReentrancy()
        Dim newItems = If(items, Enumerable.Empty(Of T)()).ToList()
        Me.Items.Clear()
        For Each entry In newItems
            Me.Items.Add(entry)
        Next
        OnPropertyChanged(New PropertyChangedEventArgs("Count"))
        OnPropertyChanged(New PropertyChangedEventArgs("Item[]"))
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub
End Class
End Namespace
