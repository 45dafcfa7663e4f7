' Settings window wired to the undo binder; its button asks the owning MainPWindow to redraw, so
' Owner must be a MainPWindow.
Imports System.ComponentModel
Imports System.Windows
Imports App.UndoBinding

Namespace PatGen
Public Class WinSettings

    ReadOnly _dialogUndoContext As New UndoBinder
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        _dialogUndoContext.HookWindow(Me)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        _dialogUndoContext.RegisterRoot(Me)
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        CType(Owner, MainPWindow).RefreshDrawing()
    End Sub
End Class
End Namespace
