// Stand-in additions for HelixToolkit.Wpf.SharpDX (the 3D renderer) that PatGen's main window uses; draws nothing.
using System.Windows;

namespace HelixToolkit.Wpf.SharpDX
{
    public partial class Viewport3DX
    {
        public static readonly RoutedEvent CameraChangedEvent = EventManager.RegisterRoutedEvent("CameraChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Viewport3DX));
        public event RoutedEventHandler CameraChanged { add { AddHandler(CameraChangedEvent, value); } remove { RemoveHandler(CameraChangedEvent, value); } }
    }
}

namespace HelixToolkit.Wpf.SharpDX
{
    using System.Windows.Media.Media3D;
    using global::SharpDX;

    public partial class Viewport3DX
    {
        public Point3D FixedRotationPoint { get; set; }
        public BoundingBox FindBounds() { return new BoundingBox(); }
    }

    // The camera's placement, read and set through any camera (it is a projection camera's).
    public abstract partial class Camera
    {
        public Point3D Position { get { return ((ProjectionCamera)this).Position; } set { ((ProjectionCamera)this).Position = value; } }
        public Vector3D LookDirection { get { return ((ProjectionCamera)this).LookDirection; } set { ((ProjectionCamera)this).LookDirection = value; } }
        public Vector3D UpDirection { get { return ((ProjectionCamera)this).UpDirection; } set { ((ProjectionCamera)this).UpDirection = value; } }
    }
}
