' Base class that raises PropertyChanged for derived objects. Their property setters call
' SetValue, which writes the backing field and notifies listeners only when the value actually
' differs.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace PatGen
Public MustInherit Class ObservableObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Function SetValue(Of T)(ByRef backingField As T, value As T,
        <CallerMemberName> Optional propertyName As String = "") As Boolean
        ' Object.Equals accepts Nothing on either side, so assigning Nothing over Nothing raises
        ' no event.
        If Object.Equals(backingField, value) Then Return False

        backingField = value
        NotifyPropertyChanged(propertyName)
        Return True
    End Function
End Class
End Namespace
