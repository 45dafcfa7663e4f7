' Holds the display state for one panel in a 3D view: a name, its line geometry, an ambient light
' color and a panel grid object. Each property setter raises a change notification only when the
' new value differs from the stored one. The constructor sets up rendering before anything is
' shown: an effects manager, white ambient light, a fixed orthographic camera and a colored view
' cube texture.
Imports PatGen
Imports HelixToolkit.Wpf.SharpDX

Namespace BelneRex
''' <summary>
''' Class to hold AI Panel data plotting on global 3d geometry view 
''' </summary>
Public Class AI_Panel_Data
    Inherits BaseViewModel

    Private panelNameValue As String
    Public Property PanelName As String
        Get
            Return panelNameValue
        End Get
        Set(value As String)
            ' Ordinal comparison treats names that differ only in case as different, so they raise
            ' a notification; an identical value, including Nothing to Nothing, returns without
            ' notifying.
            If String.Equals(panelNameValue, value, StringComparison.Ordinal) Then
                Exit Property
            End If
            panelNameValue = value
            NotifyPropertyChanged(NameOf(PanelName))
        End Set
    End Property

    Private panelLinesValue As LineGeometry3D
    Public Property AI_PanelLines As LineGeometry3D
        Get
            Return panelLinesValue
        End Get
        Set(value As LineGeometry3D)
            ' Object.Equals counts two Nothing values as equal and otherwise uses the geometry's
            ' own Equals, so assigning the same instance again raises no notification.
            If Object.Equals(panelLinesValue, value) Then Return
            panelLinesValue = value
            NotifyPropertyChanged(NameOf(AI_PanelLines))
        End Set
    End Property

    Private ambientLightColorValue As System.Windows.Media.Color
    Public Property AmbientLightColor As System.Windows.Media.Color
        Get
            Return ambientLightColorValue
        End Get
        Set(value As System.Windows.Media.Color)
            ' Colors compare by their channel values, so an equal color, even from a different
            ' source, does not notify.
            If ambientLightColorValue = value Then Return
            ambientLightColorValue = value
            NotifyPropertyChanged(NameOf(AmbientLightColor))
        End Set
    End Property


    Private panelObjValue As MainViewModel.PanelGrid
    Public Property PanelObj As MainViewModel.PanelGrid
        Get
            Return panelObjValue
        End Get
        Set(value As MainViewModel.PanelGrid)
            If Object.Equals(panelObjValue, value) Then Return
            panelObjValue = value
            NotifyPropertyChanged(NameOf(PanelObj))
        End Set
    End Property

    Public Sub New()
        ' The effects manager is created first because the view cube texture below is built with
        ' it.
        EffectsManager = New DefaultEffectsManager()
        AmbientLightColor = System.Windows.Media.Colors.White
        ' The camera at (0,-100,0) looks along +Y with +Z up, so the 100-long look direction
        ' reaches the origin and the XZ plane is seen face-on; the infinite far plane keeps
        ' distant geometry from being clipped.
        Dim newCamera = New OrthographicCamera() With
            {
                .Position = New System.Windows.Media.Media3D.Point3D(0, -100, 0),
                .LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 100, 0),
                .UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1),
                .NearPlaneDistance = 0.1,
                .FarPlaneDistance = Double.PositiveInfinity
        }
        Camera = newCamera
        ' Front and rear faces are green, left and right red, top and bottom blue, all labelled in
        ' white; the result is cast to TextureModel.
        ViewCubeTexture = CType(
                BitmapExtensions.CreateViewBoxTexture(
                EffectsManager, "Front", "Rear", "Left", "Right", "Top", "Bottom",
                New SharpDX.Color4(0F, 0.6F, 0F, 1F), ' front color
                New SharpDX.Color4(0F, 0.6F, 0F, 1F), ' rear color
                New SharpDX.Color4(0.7F, 0F, 0F, 1F), ' left color
                New SharpDX.Color4(0.7F, 0F, 0F, 1F), ' right color
                New SharpDX.Color4(0F, 0F, 0.7F, 1F), ' top color
                New SharpDX.Color4(0F, 0F, 0.7F, 1F), ' bottom color
                New SharpDX.Color4(1F, 1F, 1F, 1F), ' front text color
                New SharpDX.Color4(1F, 1F, 1F, 1F), ' rear text color
                New SharpDX.Color4(1F, 1F, 1F, 1F), ' left text color
                New SharpDX.Color4(1F, 1F, 1F, 1F), ' right text color
                New SharpDX.Color4(1F, 1F, 1F, 1F), ' top text color
                New SharpDX.Color4(1F, 1F, 1F, 1F), ' bottom text color
                "Arial", SharpDX.DirectWrite.FontWeight.SemiBold, SharpDX.DirectWrite.FontStyle.Normal, 64, 100), TextureModel)
    End Sub

    ' end of class 
End Class
End Namespace
