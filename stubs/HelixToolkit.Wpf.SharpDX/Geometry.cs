// Stand-in for HelixToolkit.Wpf.SharpDX (3D renderer): geometry containers and builders. They hold the points the
// code gives them; nothing is drawn.
using System;
using System.Collections.Generic;
using SharpDX;

namespace HelixToolkit.Wpf.SharpDX
{
    public partial class Vector3Collection : List<Vector3>
    {
        public Vector3Collection() { }
        public Vector3Collection(IEnumerable<Vector3> items) : base(items) { }
        public Vector3Collection(int capacity) : base(capacity) { }
    }

    public partial class Vector2Collection : List<Vector2>
    {
        public Vector2Collection() { }
        public Vector2Collection(IEnumerable<Vector2> items) : base(items) { }
    }

    public partial class Color4Collection : List<Color4>
    {
        public Color4Collection() { }
        public Color4Collection(IEnumerable<Color4> items) : base(items) { }
    }

    public partial class IntCollection : List<int>
    {
        public IntCollection() { }
        public IntCollection(IEnumerable<int> items) : base(items) { }
        public IntCollection(int capacity) : base(capacity) { }
    }

    public abstract partial class Geometry3D
    {
        public Vector3Collection Positions { get; set; } = new Vector3Collection();
        public IntCollection Indices { get; set; } = new IntCollection();
        public Color4Collection Colors { get; set; }
        public object Tag { get; set; }

        /// <summary>Axis-aligned box around the positions.</summary>
        public BoundingBox Bound
        {
            get { return Positions == null || Positions.Count == 0 ? new BoundingBox() : BoundingBox.FromPoints(Positions.ToArray()); }
        }
    }

    public partial class MeshGeometry3D : Geometry3D
    {
        public IntCollection TriangleIndices { get { return Indices; } set { Indices = value; } }
        public Vector3Collection Normals { get; set; }
        public Vector2Collection TextureCoordinates { get; set; }
    }

    public partial class LineGeometry3D : Geometry3D { }

    public partial class PointGeometry3D : Geometry3D { }

    public partial class TextInfo
    {
        public TextInfo() { }
        public TextInfo(string text, Vector3 origin) { Text = text; Origin = origin; }
        public string Text { get; set; }
        public Vector3 Origin { get; set; }
        public float Scale { get; set; } = 1f;
        public Color4 Foreground { get; set; } = Color4.Black;
        public Color4 Background { get; set; } = new Color4(0, 0, 0, 0);
        public Vector2 Offset { get; set; }
        public float Angle { get; set; }
    }

    public partial class BillboardText3D : Geometry3D
    {
        public IList<TextInfo> TextInfo { get; } = new List<TextInfo>();
    }

    /// <summary>Polygon given by its corner points.</summary>
    public partial class Polygon3D
    {
        public Polygon3D() { }
        public Polygon3D(IList<Vector3> points) { Points = points; }
        public IList<Vector3> Points { get; set; } = new List<Vector3>();
    }

    /// <summary>Collects line segments: two positions and two indices per line.</summary>
    public partial class LineBuilder
    {
        private readonly Vector3Collection _positions = new Vector3Collection();
        private readonly IntCollection _indices = new IntCollection();

        public void AddLine(Vector3 p0, Vector3 p1)
        {
            _indices.Add(_positions.Count); _positions.Add(p0);
            _indices.Add(_positions.Count); _positions.Add(p1);
        }

        public LineGeometry3D ToLineGeometry3D(bool unshareVertices = false)
        {
            return new LineGeometry3D { Positions = new Vector3Collection(_positions), Indices = new IntCollection(_indices) };
        }
    }

    /// <summary>Collects shapes for a mesh. The renderer stand-in draws nothing, so only the defining points are kept
    /// (a sphere as its centre, a cylinder as its two end points, a tube as its path).</summary>
    public partial class MeshBuilder
    {
        private readonly Vector3Collection _positions = new Vector3Collection();
        public MeshBuilder() { }
        public MeshBuilder(bool generateNormals, bool generateTexCoords = false) { }

        public void AddSphere(Vector3 center, double radius = 1, int thetaDiv = 32, int phiDiv = 32) { _positions.Add(center); }
        public void AddCylinder(Vector3 p1, Vector3 p2, double radius = 1, int thetaDiv = 32, bool cap1 = true, bool cap2 = true)
        {
            _positions.Add(p1); _positions.Add(p2);
        }

        public void AddTube(IList<Vector3> path, double diameter, int thetaDiv, bool isTubeClosed, bool frontCap = false, bool backCap = false)
        {
            _positions.AddRange(path);
        }

        public MeshGeometry3D ToMeshGeometry3D() { return new MeshGeometry3D { Positions = new Vector3Collection(_positions) }; }
        public MeshGeometry3D ToMesh() { return ToMeshGeometry3D(); }
    }

    public partial class TextureModel
    {
        public System.IO.Stream CompressedStream { get; }
        public TextureModel(System.IO.Stream stream) { CompressedStream = stream; }
        public static implicit operator TextureModel(System.IO.Stream stream) { return new TextureModel(stream); }
    }

    public static partial class BitmapExtensions
    {
        /// <summary>View cube texture (no image here: the renderer is not there).</summary>
        public static TextureModel CreateViewBoxTexture(IEffectsManager manager, string front, string back, string left, string right, string up, string down,
            Color4 frontFace, Color4 backFace, Color4 leftFace, Color4 rightFace, Color4 upFace, Color4 downFace,
            Color4 frontText, Color4 backText, Color4 leftText, Color4 rightText, Color4 upText, Color4 downText,
            string fontFamily = "Arial", global::SharpDX.DirectWrite.FontWeight fontWeight = global::SharpDX.DirectWrite.FontWeight.SemiBold,
            global::SharpDX.DirectWrite.FontStyle fontStyle = global::SharpDX.DirectWrite.FontStyle.Normal, double fontSize = 64, int faceSize = 100)
        {
            return new TextureModel(new System.IO.MemoryStream());
        }
    }
}

// Namespaces the callers import (their types live in HelixToolkit.Wpf.SharpDX here).
namespace HelixToolkit { internal static partial class NamespaceMarker { } }
namespace HelixToolkit.Wpf { internal static partial class NamespaceMarker { } }
namespace HelixToolkit.SharpDX { internal static partial class NamespaceMarker { } }
namespace HelixToolkit.SharpDX.Core { internal static partial class NamespaceMarker { } }
namespace HelixToolkit.Wpf.SharpDX.Helper { internal static partial class NamespaceMarker { } }
