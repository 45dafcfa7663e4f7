// Stand-in additions for HelixToolkit.Wpf.SharpDX (the 3D renderer) that BelneRex's main window uses: the viewport's
// routed view commands, the camera core's position and projection, and whether an element is drawn. Draws nothing.
using System.Windows;
using System.Windows.Input;
using global::SharpDX;

namespace HelixToolkit.Wpf.SharpDX
{
    /// <summary>The viewport's routed commands (rotate and the standard views).</summary>
    public static partial class ViewportCommands
    {
        public static readonly RoutedCommand Rotate = new RoutedCommand("Rotate", typeof(ViewportCommands));
        public static readonly RoutedCommand BackView = new RoutedCommand("BackView", typeof(ViewportCommands));
        public static readonly RoutedCommand FrontView = new RoutedCommand("FrontView", typeof(ViewportCommands));
        public static readonly RoutedCommand TopView = new RoutedCommand("TopView", typeof(ViewportCommands));
        public static readonly RoutedCommand BottomView = new RoutedCommand("BottomView", typeof(ViewportCommands));
        public static readonly RoutedCommand LeftView = new RoutedCommand("LeftView", typeof(ViewportCommands));
        public static readonly RoutedCommand RightView = new RoutedCommand("RightView", typeof(ViewportCommands));
    }

    public partial class CameraCore
    {
        /// <summary>The camera position as a vector.</summary>
        public Vector3 Position
        {
            get
            {
                if (_camera == null) return Vector3.Zero;
                var p = _camera.Position;
                return new Vector3((float)p.X, (float)p.Y, (float)p.Z);
            }
        }

        /// <summary>Projection of the camera for the given aspect ratio (orthographic width or perspective field of view).</summary>
        public Matrix CreateProjectionMatrix(float aspectRatio)
        {
            float near = (float)(_camera?.NearPlaneDistance ?? 0.001), far = float.IsInfinity((float)(_camera?.FarPlaneDistance ?? 1e6)) ? 1e6f : (float)_camera.FarPlaneDistance;
            var ortho = _camera as OrthographicCamera;
            if (ortho != null) return Matrix.OrthoRH((float)ortho.Width, (float)ortho.Width / aspectRatio, near, far);
            var persp = _camera as PerspectiveCamera;
            float fov = (float)((persp?.FieldOfView ?? 45) * System.Math.PI / 180);
            return Matrix.PerspectiveFovRH(fov, aspectRatio, System.Math.Max(near, 0.001f), far);
        }
    }

    public abstract partial class Element3D
    {
        /// <summary>Whether the element is drawn (the angle labels bind it to the view model).</summary>
        public static readonly DependencyProperty IsRenderingProperty = DependencyProperty.Register("IsRendering", typeof(bool), typeof(Element3D), new PropertyMetadata(true));
        public bool IsRendering { get { return (bool)GetValue(IsRenderingProperty); } set { SetValue(IsRenderingProperty, value); } }
    }
}
