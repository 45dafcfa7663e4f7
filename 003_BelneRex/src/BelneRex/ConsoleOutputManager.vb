Imports System.Windows

Namespace BelneRex
''' <summary>
''' Keeps the one ConsoleOutputWindow of the program.
''' Output of the run arrives on worker threads, so every call goes
''' through the window's dispatcher.
''' </summary>
Public Module ConsoleOutputManager
    Private _Window As ConsoleOutputWindow

    Private Function Console() As ConsoleOutputWindow
        If _Window Is Nothing Then _Window = New ConsoleOutputWindow()
        Return _Window
    End Function

    Private Sub OnUi(action As Action)
        Dim disp = If(_Window IsNot Nothing, _Window.Dispatcher, System.Windows.Application.Current?.Dispatcher)
        If disp Is Nothing OrElse disp.CheckAccess() Then action() Else disp.Invoke(action)
    End Sub

    Public Sub EnsureOwner(owner As Window)
        OnUi(Sub() If Console().Owner IsNot owner Then Console().Owner = owner)
    End Sub

    Public Sub AppendLine(line As String)
        OnUi(Sub() Console().AppendLine(line))
    End Sub

    Public Sub Clear()
        OnUi(Sub() Console().ClearAll())
    End Sub

    Public Function HasText() As Boolean
        Return _Window IsNot Nothing AndAlso _Window.HasText()
    End Function

    ''' <summary>Shows the console beside its owner; activate brings it to the front.</summary>
    Public Sub Show(owner As Window, activate As Boolean)
        OnUi(Sub()
                 Dim w = Console()
                 If w.Owner Is Nothing AndAlso owner IsNot w Then w.Owner = owner
                 w.Show()
                 If activate Then w.Activate()
             End Sub)
    End Sub

    Public Sub HideWindow()
        If _Window IsNot Nothing Then OnUi(Sub() _Window.Hide())
    End Sub
End Module
End Namespace
