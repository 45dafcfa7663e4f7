Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
    Implements IComponentConnector, IStyleConnector

End Class
End Namespace
