// Stand-in for the CAD host's model API (Tekla.Structures.Model): the model keeps in memory what the code
// inserts, modifies and deletes, so selecting and enumerating gives it back.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Tekla.Structures.Geometry3d;

namespace Tekla.Structures.Model
{
    /// <summary>The in-memory model every Model instance opens.</summary>
    public static partial class ModelStore
    {
        private static int _nextId = 1;
        internal static readonly List<ModelObject> Objects = new List<ModelObject>();
        internal static readonly object Sync = new object();

        internal static bool Add(ModelObject o)
        {
            lock (Sync)
            {
                if (o.Identifier.ID <= 0) o.Identifier = new Identifier(_nextId++);
                if (!Objects.Contains(o)) Objects.Add(o);
                return true;
            }
        }
        internal static bool Contains(ModelObject o) { lock (Sync) return o != null && Objects.Contains(o); }
        internal static bool Remove(ModelObject o) { lock (Sync) return Objects.Remove(o); }
        internal static ModelObject Find(Identifier id) { lock (Sync) return Objects.FirstOrDefault(x => x.Identifier.Equals(id)); }
        internal static List<ModelObject> Snapshot() { lock (Sync) return Objects.ToList(); }

        /// <summary>Empties the model (a new, empty host model).</summary>
        public static void Clear() { lock (Sync) { Objects.Clear(); _nextId = 1; } }
    }

    public partial class ModelInfo
    {
        public string ModelName { get; set; } = "Model";
        public string ModelPath { get; set; } = Environment.CurrentDirectory;
    }

    public partial class Model
    {
        private readonly WorkPlaneHandler _workPlane = new WorkPlaneHandler();
        public bool GetConnectionStatus() { return true; }
        public ModelInfo GetInfo() { return new ModelInfo(); }
        public bool CommitChanges() { return true; }
        public WorkPlaneHandler GetWorkPlaneHandler() { return _workPlane; }
        public ModelObjectSelector GetModelObjectSelector() { return new ModelObjectSelector(); }
        public ModelObject SelectModelObject(Identifier id) { return ModelStore.Find(id); }
    }

    public partial class TransformationPlane
    {
        public CoordinateSystem CoordinateSystem { get; } = new CoordinateSystem();
        public TransformationPlane() { }
        public TransformationPlane(CoordinateSystem cs) { CoordinateSystem = cs; }
    }

    public partial class WorkPlaneHandler
    {
        private TransformationPlane _current = new TransformationPlane();
        public TransformationPlane GetCurrentTransformationPlane() { return _current; }
        public bool SetCurrentTransformationPlane(TransformationPlane plane) { _current = plane ?? new TransformationPlane(); return true; }
    }

    public partial class ModelObjectEnumerator : IEnumerator, IEnumerable
    {
        private readonly List<ModelObject> _items;
        private int _index = -1;
        public ModelObjectEnumerator(IEnumerable<ModelObject> items) { _items = items.ToList(); }
        public ModelObject Current { get { return _index >= 0 && _index < _items.Count ? _items[_index] : null; } }
        object IEnumerator.Current { get { return Current; } }
        public bool MoveNext() { _index++; return _index < _items.Count; }
        public void Reset() { _index = -1; }
        public int GetSize() { return _items.Count; }
        public IEnumerator GetEnumerator() { return this; }
    }

    public partial class ModelObjectSelector
    {
        public ModelObjectEnumerator GetAllObjects() { return new ModelObjectEnumerator(ModelStore.Snapshot()); }
        public ModelObjectEnumerator GetAllObjectsWithType(ModelObject.ModelObjectEnum type)
        {
            return new ModelObjectEnumerator(ModelStore.Snapshot().Where(o => o.ObjectType == type));
        }
    }

    public abstract partial class Object
    {
        public Identifier Identifier { get; set; } = new Identifier();
    }

    public abstract partial class ModelObject : Object
    {
        public enum ModelObjectEnum
        {
            UNKNOWN = 0, BEAM = 1, POLYBEAM = 2, CONTOURPLATE = 3, BOOLEANPART = 4, FITTING = 5, CUTPLANE = 6,
            WELD = 7, ASSEMBLY = 8, BOLT_ARRAY = 9, GRIDPLANE = 10, GRID = 11, CONNECTION = 12, COMPONENT = 13,
            TASK = 14, CONTROL_POINT = 15
        }

        private readonly Dictionary<string, object> _userProperties = new Dictionary<string, object>();

        internal virtual ModelObjectEnum ObjectType { get { return ModelObjectEnum.UNKNOWN; } }

        public virtual bool Insert() { return ModelStore.Add(this); }
        public virtual bool Modify() { return ModelStore.Contains(this); }
        public virtual bool Delete() { return ModelStore.Remove(this); }
        public virtual bool Select() { return ModelStore.Find(Identifier) != null; }

        public bool SetUserProperty(string name, string value) { _userProperties[name] = value; return true; }
        public bool SetUserProperty(string name, double value) { _userProperties[name] = value; return true; }
        public bool SetUserProperty(string name, int value) { _userProperties[name] = value; return true; }
        public bool GetUserProperty(string name, ref string value) { return TryGet(name, ref value); }
        public bool GetUserProperty(string name, ref double value) { return TryGet(name, ref value); }
        public bool GetUserProperty(string name, ref int value) { return TryGet(name, ref value); }

        private bool TryGet<T>(string name, ref T value)
        {
            object o;
            if (!_userProperties.TryGetValue(name, out o)) return false;
            try { value = (T)Convert.ChangeType(o, typeof(T), System.Globalization.CultureInfo.InvariantCulture); return true; }
            catch (Exception) { return false; }
        }

        public virtual CoordinateSystem GetCoordinateSystem() { return new CoordinateSystem(); }
    }

    public partial class Profile { public string ProfileString { get; set; } = string.Empty; }
    public partial class Material { public string MaterialString { get; set; } = string.Empty; }

    public partial class Position
    {
        public enum PlaneEnum { MIDDLE = 0, LEFT = 1, RIGHT = 2 }
        public enum RotationEnum { FRONT = 0, TOP = 1, BACK = 2, BELOW = 3 }
        public enum DepthEnum { MIDDLE = 0, FRONT = 1, BEHIND = 2 }
        public PlaneEnum Plane { get; set; }
        public double PlaneOffset { get; set; }
        public RotationEnum Rotation { get; set; }
        public double RotationOffset { get; set; }
        public DepthEnum Depth { get; set; }
        public double DepthOffset { get; set; }
    }

    public abstract partial class Part : ModelObject
    {
        public string Name { get; set; } = string.Empty;
        public string Finish { get; set; } = string.Empty;
        public string Class { get; set; } = string.Empty;
        public Profile Profile { get; set; } = new Profile();
        public Material Material { get; set; } = new Material();
        public Position Position { get; set; } = new Position();
        public Solid GetSolid() { return new Solid(this); }
    }

    public partial class Beam : Part
    {
        public Point StartPoint { get; set; } = new Point();
        public Point EndPoint { get; set; } = new Point();
        public Beam() { }
        public Beam(Point startPoint, Point endPoint) { StartPoint = startPoint; EndPoint = endPoint; }
        internal override ModelObjectEnum ObjectType { get { return ModelObjectEnum.BEAM; } }

        /// <summary>Local axes: X along the beam, Y perpendicular to it in the vertical plane when it can be.</summary>
        public override CoordinateSystem GetCoordinateSystem() { return Axes.From(StartPoint, EndPoint); }
    }

    public partial class PolyBeam : Part
    {
        public Contour Contour { get; set; } = new Contour();
        internal override ModelObjectEnum ObjectType { get { return ModelObjectEnum.POLYBEAM; } }

        /// <summary>Local axes of the first contour segment.</summary>
        public override CoordinateSystem GetCoordinateSystem()
        {
            var pts = Contour.ContourPoints;
            if (pts.Count < 2) return new CoordinateSystem();
            return Axes.From((Point)pts[0], (Point)pts[1]);
        }
    }

    internal static partial class Axes
    {
        internal static CoordinateSystem From(Point a, Point b)
        {
            var x = new Vector(b.X - a.X, b.Y - a.Y, b.Z - a.Z);
            x.Normalize();
            var up = Math.Abs(x.Z) > 0.999 ? new Vector(1, 0, 0) : new Vector(0, 0, 1);
            var y = up.Cross(x).Cross(x) * -1;
            y.Normalize();
            return new CoordinateSystem(new Point(a), x, y);
        }
    }

    public partial class Contour
    {
        public ArrayList ContourPoints { get; set; } = new ArrayList();
        public void AddContourPoint(ContourPoint point) { ContourPoints.Add(point); }
    }

    public partial class Chamfer { }

    public partial class ContourPoint : Point
    {
        public Chamfer Chamfer { get; set; }
        public ContourPoint() { }
        public ContourPoint(Point point, Chamfer chamfer) : base(point) { Chamfer = chamfer; }
    }

    /// <summary>Solid of a part (no faces here: the host computes them).</summary>
    public partial class Solid
    {
        public Part Part { get; }
        public Solid(Part part) { Part = part; }
    }

    public abstract partial class BaseComponent : ModelObject
    {
        public string Name { get; set; } = string.Empty;
        public int Number { get; set; }
        private readonly Dictionary<string, object> _attributes = new Dictionary<string, object>();
        internal readonly List<ModelObject> Children = new List<ModelObject>();

        public void SetAttribute(string name, string value) { _attributes[name] = value; }
        public void SetAttribute(string name, double value) { _attributes[name] = value; }
        public void SetAttribute(string name, int value) { _attributes[name] = value; }
        public bool GetAttribute(string name, ref string value) { object o; if (!_attributes.TryGetValue(name, out o)) return false; value = Convert.ToString(o, System.Globalization.CultureInfo.InvariantCulture); return true; }
        public bool GetAttribute(string name, ref double value) { object o; if (!_attributes.TryGetValue(name, out o)) return false; value = Convert.ToDouble(o, System.Globalization.CultureInfo.InvariantCulture); return true; }
        public bool GetAttribute(string name, ref int value) { object o; if (!_attributes.TryGetValue(name, out o)) return false; value = Convert.ToInt32(o, System.Globalization.CultureInfo.InvariantCulture); return true; }

        /// <summary>Objects the component made; the stand-in makes none, so this holds what was added to it.</summary>
        public ModelObjectEnumerator GetChildren() { return new ModelObjectEnumerator(Children); }
    }

    public partial class Connection : BaseComponent
    {
        public ModelObject PrimaryObject { get; private set; }
        public ArrayList SecondaryObjects { get; } = new ArrayList();
        public AutoDirectionTypeEnum AutoDirectionType { get; set; }
        public PositionTypeEnum PositionType { get; set; }
        internal override ModelObjectEnum ObjectType { get { return ModelObjectEnum.CONNECTION; } }

        public bool SetPrimaryObject(ModelObject o) { PrimaryObject = o; return o != null; }
        public bool SetSecondaryObject(ModelObject o) { SecondaryObjects.Clear(); if (o != null) SecondaryObjects.Add(o); return o != null; }
        public bool SetSecondaryObjects(ArrayList objects) { SecondaryObjects.Clear(); SecondaryObjects.AddRange(objects); return objects.Count > 0; }

        /// <summary>A connection goes into the model only when its primary part is there.</summary>
        public override bool Insert()
        {
            if (PrimaryObject == null) return false;
            return base.Insert();
        }
    }

    public partial class Assembly : ModelObject
    {
        public string Name { get; set; } = string.Empty;
        private ModelObject _main;
        private readonly ArrayList _secondaries = new ArrayList();
        internal override ModelObjectEnum ObjectType { get { return ModelObjectEnum.ASSEMBLY; } }
        public ModelObject GetMainPart() { return _main; }
        public bool SetMainPart(Part part) { _main = part; return part != null; }
        public ArrayList GetSecondaries() { return _secondaries; }
        public bool Add(ModelObject o) { _secondaries.Add(o); return true; }
    }

    public partial class Task : ModelObject
    {
        public string Name { get; set; } = string.Empty;
        private readonly List<ModelObject> _members = new List<ModelObject>();
        internal override ModelObjectEnum ObjectType { get { return ModelObjectEnum.TASK; } }
        public ModelObjectEnumerator GetChildren() { return new ModelObjectEnumerator(_members); }
        public bool AddObjectsToTask(ArrayList objects) { foreach (ModelObject o in objects) _members.Add(o); return true; }
    }
}

namespace Tekla.Structures.Model.Operations
{
    public static partial class Operation
    {
        /// <summary>Last prompt shown in the host's status bar.</summary>
        public static string LastPrompt { get; private set; } = string.Empty;
        public static void DisplayPrompt(string message) { LastPrompt = message ?? string.Empty; }
    }
}

namespace Tekla.Structures.Model.UI
{
    public partial class View
    {
        public string Name { get; set; } = string.Empty;
        public double ViewDepthUp { get; set; }
        public double ViewDepthDown { get; set; }
        public bool Modify() { return true; }
    }

    public static partial class ViewHandler
    {
        private static readonly View _active = new View();
        public static View GetActiveView() { return _active; }
        public static bool RedrawView(View view) { return view != null; }
    }
}
