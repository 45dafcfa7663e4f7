Imports System.Drawing
Imports System.Windows.Controls
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports AlreTor
Imports Xbim.Ifc2x3.ProductExtension
Imports Color = System.Windows.Media.Color
Imports MessageBox = System.Windows.MessageBox
Imports Point = System.Windows.Point

Namespace BelneRex

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


#Region "Controls for Lower Cross Arms"


#End Region


#Region "Controls for Right Cross Arms"


#Region "Tab Profile Mod"
#End Region

#End Region

End Class
End Namespace
