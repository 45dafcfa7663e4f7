// Stand-in additions for HelixToolkit.Wpf.SharpDX (the 3D renderer) that 003's IFC viewer uses; draws nothing.
namespace HelixToolkit.Wpf.SharpDX
{
    using global::SharpDX;

    public abstract partial class GeometryModel3D
    {
        /// <summary>Box around the model's points (no transforms are applied here, so it is the geometry's box).</summary>
        public BoundingBox BoundsWithTransform { get { return Geometry == null ? new BoundingBox() : Geometry.Bound; } }
    }
}
