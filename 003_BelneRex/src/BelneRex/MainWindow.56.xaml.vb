Imports System.Windows.Controls

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

End Class
End Namespace
