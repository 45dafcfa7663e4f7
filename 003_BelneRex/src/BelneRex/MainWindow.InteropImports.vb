Imports System.Runtime.CompilerServices
Imports System.Runtime.Remoting.Messaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports Ookii.Dialogs.Wpf
Imports BelneRex

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


End Class
End Namespace
