Imports HelixToolkit.Wpf.SharpDX

Namespace PatGen
''' <summary>
''' Base of the 3D view models: the window title, the camera, the effects manager and the view-cube
''' texture of the view,
''' with change notification from ObservableObject.
''' </summary>
Public MustInherit Class BaseViewModel
    Inherits ObservableObject

    Private _title As String
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            SetValue(_title, value)
        End Set
    End Property

    Private _camera As Camera
    Public Property Camera As Camera
        Get
            Return _camera
        End Get
        Set(value As Camera)
            SetValue(_camera, value)
        End Set
    End Property

    Private _effectsManager As IEffectsManager
    Public Property EffectsManager As IEffectsManager
        Get
            Return _effectsManager
        End Get
        Set(value As IEffectsManager)
            SetValue(_effectsManager, value)
        End Set
    End Property

    Private _viewCubeTexture As TextureModel
    Public Property ViewCubeTexture As TextureModel
        Get
            Return _viewCubeTexture
        End Get
        Set(value As TextureModel)
            SetValue(_viewCubeTexture, value)
        End Set
    End Property
End Class
End Namespace
