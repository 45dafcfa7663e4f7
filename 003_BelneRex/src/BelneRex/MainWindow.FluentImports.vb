Imports AlreTor
Imports PatGen
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports Fluent
Imports SharpDX
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Tekla.Structures.Model
Imports Material = HelixToolkit.Wpf.SharpDX.Material

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

End Class
End Namespace
