// Stand-in for HelixToolkit.Wpf.SharpDX (3D renderer): viewport, scene elements, cameras, materials and lights as WPF
// elements that draw nothing. Property values are kept so the code that sets and reads them runs.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using SharpDX;
using Color = System.Windows.Media.Color;
using Point = System.Windows.Point;
using Matrix = SharpDX.Matrix;

namespace HelixToolkit.Wpf.SharpDX
{
    public enum PointFigure { Rect, Ellipse, Cross }
    public enum CameraRotationMode { Turntable, Trackball, Turnball }

    public interface IEffectsManager : IDisposable { }

    public partial class EffectsManager : IEffectsManager
    {
        public void Dispose() { }
    }

    public partial class DefaultEffectsManager : EffectsManager { }

    public abstract partial class Material : DependencyObject
    {
        public string Name { get; set; }
    }

    public partial class PhongMaterial : Material
    {
        public Color4 DiffuseColor { get; set; } = Color4.White;
        public Color4 AmbientColor { get; set; } = Color4.Black;
        public Color4 SpecularColor { get; set; } = Color4.Black;
        public Color4 EmissiveColor { get; set; } = Color4.Black;
        public Color4 ReflectiveColor { get; set; } = Color4.Black;
        public float SpecularShininess { get; set; } = 1f;
        public PhongMaterial CloneMaterial() { return (PhongMaterial)MemberwiseClone(); }
    }

    /// <summary>Named ready-made materials (a diffuse colour that goes with each name).</summary>
    public static partial class PhongMaterials
    {
        private static PhongMaterial Make(string name, float r, float g, float b) { return new PhongMaterial { Name = name, DiffuseColor = new Color4(r, g, b, 1f) }; }
        public static PhongMaterial LightGray { get { return Make("LightGray", 0.83f, 0.83f, 0.83f); } }
        public static PhongMaterial Gray { get { return Make("Gray", 0.5f, 0.5f, 0.5f); } }
        public static PhongMaterial Red { get { return Make("Red", 1f, 0f, 0f); } }
        public static PhongMaterial Green { get { return Make("Green", 0f, 0.5f, 0f); } }
        public static PhongMaterial Blue { get { return Make("Blue", 0f, 0f, 1f); } }
        public static PhongMaterial Emerald { get { return Make("Emerald", 0.08f, 0.6f, 0.08f); } }
        public static PhongMaterial Ruby { get { return Make("Ruby", 0.6f, 0.04f, 0.04f); } }
        public static PhongMaterial Chrome { get { return Make("Chrome", 0.4f, 0.4f, 0.4f); } }
        public static PhongMaterial PolishedCopper { get { return Make("PolishedCopper", 0.55f, 0.21f, 0.07f); } }
    }

    public partial class LineMaterial : Material
    {
        public Color Color { get; set; } = Colors.Black;
        public double Thickness { get; set; } = 1;
    }

    public abstract partial class Camera : DependencyObject
    {
        /// <summary>Moves the camera back along its look direction until the box fits in view.</summary>
        public void ZoomExtents(Viewport3DX viewport, BoundingBox bounds, double animationTime = 0)
        {
            var pc = this as ProjectionCamera;
            if (pc == null) return;
            var c = (bounds.Minimum + bounds.Maximum) * 0.5f;
            double radius = Math.Max((bounds.Maximum - bounds.Minimum).Length() / 2, 1e-6);
            var dir = pc.LookDirection; if (dir.Length == 0) dir = new Vector3D(0, 0, -1);
            dir.Normalize();
            pc.LookDirection = dir * (radius * 2);
            pc.Position = new Point3D(c.X, c.Y, c.Z) - pc.LookDirection;
        }
    }

    public abstract partial class ProjectionCamera : Camera
    {
        public Point3D Position { get; set; }
        public Vector3D LookDirection { get; set; } = new Vector3D(0, 0, -1);
        public Vector3D UpDirection { get; set; } = new Vector3D(0, 1, 0);
        public double NearPlaneDistance { get; set; } = 0.001;
        public double FarPlaneDistance { get; set; } = double.PositiveInfinity;
    }

    public partial class OrthographicCamera : ProjectionCamera
    {
        public double Width { get; set; } = 10;
    }

    public partial class PerspectiveCamera : ProjectionCamera
    {
        public double FieldOfView { get; set; } = 45;
    }

    /// <summary>The camera as the renderer sees it: gives the view matrix.</summary>
    public partial class CameraCore
    {
        private readonly ProjectionCamera _camera;
        public CameraCore(Camera camera) { _camera = camera as ProjectionCamera; }
        public Matrix CreateViewMatrix()
        {
            if (_camera == null) return Matrix.Identity;
            var p = _camera.Position; var l = _camera.LookDirection; var u = _camera.UpDirection;
            var eye = new Vector3((float)p.X, (float)p.Y, (float)p.Z);
            return Matrix.LookAtRH(eye, eye + new Vector3((float)l.X, (float)l.Y, (float)l.Z), new Vector3((float)u.X, (float)u.Y, (float)u.Z));
        }
    }

    public partial class Element3DCollection : ObservableCollection<Element3D> { }

    public partial class ObservableElement3DCollection : ObservableCollection<Element3D> { }

    // As in HelixToolkit.Wpf.SharpDX 2.x, a scene element is a content element (Element3DCore : FrameworkContentElement), not a UIElement.
    public abstract partial class Element3D : FrameworkContentElement
    {
        public int RenderOrder { get; set; }
        public Visibility Visibility { get; set; } = Visibility.Visible;
        public bool IsHitTestVisible { get; set; } = true;
    }

    [ContentProperty("Children")]
    public abstract partial class GroupElement3D : Element3D
    {
        public ObservableElement3DCollection Children { get; } = new ObservableElement3DCollection();
    }

    public partial class GroupModel3D : GroupElement3D { }

    public abstract partial class GeometryModel3D : Element3D
    {
        // Dependency properties, as in the real library, so the XAML can bind them.
        public static readonly DependencyProperty GeometryProperty = DependencyProperty.Register("Geometry", typeof(Geometry3D), typeof(GeometryModel3D));
        public Geometry3D Geometry { get { return (Geometry3D)GetValue(GeometryProperty); } set { SetValue(GeometryProperty, value); } }
        public int DepthBias { get; set; }
        public bool IsTransparent { get; set; }
    }

    public abstract partial class MaterialGeometryModel3D : GeometryModel3D
    {
        public static readonly DependencyProperty MaterialProperty = DependencyProperty.Register("Material", typeof(Material), typeof(MaterialGeometryModel3D));
        public Material Material { get { return (Material)GetValue(MaterialProperty); } set { SetValue(MaterialProperty, value); } }
        public global::SharpDX.Direct3D11.CullMode CullMode { get; set; } = global::SharpDX.Direct3D11.CullMode.None;
    }

    public partial class MeshGeometryModel3D : MaterialGeometryModel3D { }

    public partial class LineGeometryModel3D : GeometryModel3D
    {
        public Color Color { get; set; } = Colors.Black;
        public double Thickness { get; set; } = 1;
        public double Smoothness { get; set; }
        public double HitTestThickness { get; set; } = 1;
    }

    public partial class PointGeometryModel3D : GeometryModel3D
    {
        public Color Color { get; set; } = Colors.Black;
        public Size Size { get; set; } = new Size(1, 1);
        public PointFigure Figure { get; set; }
        public bool FixedSize { get; set; } = true;
        public double HitTestThickness { get; set; } = 4;
    }

    public partial class BillboardTextModel3D : GeometryModel3D { }

    public abstract partial class Light3D : Element3D
    {
        public static readonly DependencyProperty ColorProperty = DependencyProperty.Register("Color", typeof(Color), typeof(Light3D), new PropertyMetadata(Colors.White));
        public Color Color { get { return (Color)GetValue(ColorProperty); } set { SetValue(ColorProperty, value); } }
    }

    public partial class AmbientLight3D : Light3D { }

    public partial class PointLight3D : Light3D
    {
        public Point3D Position { get; set; }
    }

    public partial class DirectionalLight3D : Light3D
    {
        public Vector3D Direction { get; set; } = new Vector3D(0, 0, -1);
    }

    public partial class HitTestResult
    {
        public object ModelHit { get; set; }
        public object PointHit { get; set; }
        public Vector3 NormalAtHit { get; set; }
        public double Distance { get; set; }
        public bool IsValid { get; set; }
        public Geometry3D Geometry { get; set; }
        public object Tag { get; set; }
    }

    public partial class Mouse3DEventArgs : RoutedEventArgs
    {
        public Mouse3DEventArgs(RoutedEvent routedEvent, object source, HitTestResult hitTestResult, Point position, Viewport3DX viewport = null, InputEventArgs originalInputEventArgs = null)
            : base(routedEvent, source)
        {
            HitTestResult = hitTestResult; Position = position; Viewport = viewport; OriginalInputEventArgs = originalInputEventArgs;
        }
        public HitTestResult HitTestResult { get; }
        public Point Position { get; }
        public Viewport3DX Viewport { get; }
        public InputEventArgs OriginalInputEventArgs { get; }
    }

    public partial class MouseDown3DEventArgs : Mouse3DEventArgs
    {
        public MouseDown3DEventArgs(object source, HitTestResult hitTestResult, Point position, Viewport3DX viewport = null, InputEventArgs originalInputEventArgs = null)
            : base(Viewport3DX.MouseDown3DEvent, source, hitTestResult, position, viewport, originalInputEventArgs) { }
    }

    /// <summary>The 3D view. Holds its scene elements and camera; draws nothing.</summary>
    public partial class Viewport3DX : ItemsControl
    {
        public static readonly RoutedEvent MouseDown3DEvent = EventManager.RegisterRoutedEvent("MouseDown3D", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Viewport3DX));
        public static readonly RoutedEvent MouseUp3DEvent = EventManager.RegisterRoutedEvent("MouseUp3D", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Viewport3DX));
        public static readonly RoutedEvent MouseMove3DEvent = EventManager.RegisterRoutedEvent("MouseMove3D", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Viewport3DX));

        public event RoutedEventHandler MouseDown3D { add { AddHandler(MouseDown3DEvent, value); } remove { RemoveHandler(MouseDown3DEvent, value); } }
        public event RoutedEventHandler MouseUp3D { add { AddHandler(MouseUp3DEvent, value); } remove { RemoveHandler(MouseUp3DEvent, value); } }
        public event RoutedEventHandler MouseMove3D { add { AddHandler(MouseMove3DEvent, value); } remove { RemoveHandler(MouseMove3DEvent, value); } }

        public static readonly DependencyProperty CameraProperty = DependencyProperty.Register("Camera", typeof(Camera), typeof(Viewport3DX));
        public static readonly DependencyProperty EffectsManagerProperty = DependencyProperty.Register("EffectsManager", typeof(IEffectsManager), typeof(Viewport3DX));
        public static readonly DependencyProperty ViewCubeTextureProperty = DependencyProperty.Register("ViewCubeTexture", typeof(TextureModel), typeof(Viewport3DX));
        public static readonly DependencyProperty BackgroundColorProperty = DependencyProperty.Register("BackgroundColor", typeof(Color), typeof(Viewport3DX), new PropertyMetadata(Colors.White));
        public static readonly DependencyProperty ModelUpDirectionProperty = DependencyProperty.Register("ModelUpDirection", typeof(Vector3D), typeof(Viewport3DX), new PropertyMetadata(new Vector3D(0, 1, 0)));
        public static readonly DependencyProperty ShowCoordinateSystemProperty = DependencyProperty.Register("ShowCoordinateSystem", typeof(bool), typeof(Viewport3DX));
        public static readonly DependencyProperty ShowViewCubeProperty = DependencyProperty.Register("ShowViewCube", typeof(bool), typeof(Viewport3DX), new PropertyMetadata(true));
        public static readonly DependencyProperty CameraRotationModeProperty = DependencyProperty.Register("CameraRotationMode", typeof(CameraRotationMode), typeof(Viewport3DX));
        public static readonly DependencyProperty IsPanEnabledProperty = DependencyProperty.Register("IsPanEnabled", typeof(bool), typeof(Viewport3DX), new PropertyMetadata(true));
        public static readonly DependencyProperty IsZoomEnabledProperty = DependencyProperty.Register("IsZoomEnabled", typeof(bool), typeof(Viewport3DX), new PropertyMetadata(true));
        public static readonly DependencyProperty IsRotationEnabledProperty = DependencyProperty.Register("IsRotationEnabled", typeof(bool), typeof(Viewport3DX), new PropertyMetadata(true));
        public static readonly DependencyProperty PanCursorProperty = DependencyProperty.Register("PanCursor", typeof(Cursor), typeof(Viewport3DX));
        public static readonly DependencyProperty RotateAroundMouseDownPointProperty = DependencyProperty.Register("RotateAroundMouseDownPoint", typeof(bool), typeof(Viewport3DX));
        public static readonly DependencyProperty EnableMouseButtonHitTestProperty = DependencyProperty.Register("EnableMouseButtonHitTest", typeof(bool), typeof(Viewport3DX), new PropertyMetadata(true));
        public static readonly DependencyProperty FixedRotationPointEnabledProperty = DependencyProperty.Register("FixedRotationPointEnabled", typeof(bool), typeof(Viewport3DX));
        public static readonly DependencyProperty IsViewCubeEdgeClicksEnabledProperty = DependencyProperty.Register("IsViewCubeEdgeClicksEnabled", typeof(bool), typeof(Viewport3DX));
        public static readonly DependencyProperty EnableCursorPositionProperty = DependencyProperty.Register("EnableCursorPosition", typeof(bool), typeof(Viewport3DX));
        public static readonly DependencyProperty TextBrushProperty = DependencyProperty.Register("TextBrush", typeof(Brush), typeof(Viewport3DX));
        public static readonly DependencyProperty CoordinateSystemLabelForegroundProperty = DependencyProperty.Register("CoordinateSystemLabelForeground", typeof(Color), typeof(Viewport3DX));
        public static readonly DependencyProperty ShowFrameRateProperty = DependencyProperty.Register("ShowFrameRate", typeof(bool), typeof(Viewport3DX));

        public Camera Camera { get { return (Camera)GetValue(CameraProperty); } set { SetValue(CameraProperty, value); } }
        public CameraCore CameraCore { get { return new CameraCore(Camera); } }
        public IEffectsManager EffectsManager { get { return (IEffectsManager)GetValue(EffectsManagerProperty); } set { SetValue(EffectsManagerProperty, value); } }
        public TextureModel ViewCubeTexture { get { return (TextureModel)GetValue(ViewCubeTextureProperty); } set { SetValue(ViewCubeTextureProperty, value); } }
        public Color BackgroundColor { get { return (Color)GetValue(BackgroundColorProperty); } set { SetValue(BackgroundColorProperty, value); } }
        public Vector3D ModelUpDirection { get { return (Vector3D)GetValue(ModelUpDirectionProperty); } set { SetValue(ModelUpDirectionProperty, value); } }
        public bool ShowCoordinateSystem { get { return (bool)GetValue(ShowCoordinateSystemProperty); } set { SetValue(ShowCoordinateSystemProperty, value); } }
        public bool ShowViewCube { get { return (bool)GetValue(ShowViewCubeProperty); } set { SetValue(ShowViewCubeProperty, value); } }
        public CameraRotationMode CameraRotationMode { get { return (CameraRotationMode)GetValue(CameraRotationModeProperty); } set { SetValue(CameraRotationModeProperty, value); } }
        public bool IsPanEnabled { get { return (bool)GetValue(IsPanEnabledProperty); } set { SetValue(IsPanEnabledProperty, value); } }
        public bool IsZoomEnabled { get { return (bool)GetValue(IsZoomEnabledProperty); } set { SetValue(IsZoomEnabledProperty, value); } }
        public bool IsRotationEnabled { get { return (bool)GetValue(IsRotationEnabledProperty); } set { SetValue(IsRotationEnabledProperty, value); } }
        public Cursor PanCursor { get { return (Cursor)GetValue(PanCursorProperty); } set { SetValue(PanCursorProperty, value); } }
        public bool RotateAroundMouseDownPoint { get { return (bool)GetValue(RotateAroundMouseDownPointProperty); } set { SetValue(RotateAroundMouseDownPointProperty, value); } }
        public bool EnableMouseButtonHitTest { get { return (bool)GetValue(EnableMouseButtonHitTestProperty); } set { SetValue(EnableMouseButtonHitTestProperty, value); } }
        public bool FixedRotationPointEnabled { get { return (bool)GetValue(FixedRotationPointEnabledProperty); } set { SetValue(FixedRotationPointEnabledProperty, value); } }
        public bool IsViewCubeEdgeClicksEnabled { get { return (bool)GetValue(IsViewCubeEdgeClicksEnabledProperty); } set { SetValue(IsViewCubeEdgeClicksEnabledProperty, value); } }
        public bool EnableCursorPosition { get { return (bool)GetValue(EnableCursorPositionProperty); } set { SetValue(EnableCursorPositionProperty, value); } }
        public Brush TextBrush { get { return (Brush)GetValue(TextBrushProperty); } set { SetValue(TextBrushProperty, value); } }
        public Color CoordinateSystemLabelForeground { get { return (Color)GetValue(CoordinateSystemLabelForegroundProperty); } set { SetValue(CoordinateSystemLabelForegroundProperty, value); } }
        public bool ShowFrameRate { get { return (bool)GetValue(ShowFrameRateProperty); } set { SetValue(ShowFrameRateProperty, value); } }

        /// <summary>Fits the camera to the scene (nothing is drawn, so there is no scene box: the camera stays).</summary>
        public void ZoomExtents(double animationTime = 0) { }

        /// <summary>Fits the camera to the given box.</summary>
        public void ZoomExtents(Rect3D bounds, double animationTime = 0)
        {
            if (Camera == null || bounds.IsEmpty) return;
            var min = new Vector3((float)bounds.X, (float)bounds.Y, (float)bounds.Z);
            var max = min + new Vector3((float)bounds.SizeX, (float)bounds.SizeY, (float)bounds.SizeZ);
            Camera.ZoomExtents(this, new BoundingBox(min, max), animationTime);
        }

        /// <summary>Hit test at a screen point; nothing is rendered, so nothing is hit.</summary>
        public IList<HitTestResult> FindHits(Point position) { return new List<HitTestResult>(); }

        /// <summary>Ray through a screen point; there is no projection without a renderer.</summary>
        public Ray? UnProjectToRay(Point position) { return null; }
    }
}
