Imports System.Windows.Threading
Imports System.Windows.Shell
Imports Microsoft.Win32
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports MahApps.Metro.Controls

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

End Class
End Namespace
