// Stand-in for the CAD host's API (Tekla.Structures namespace): identifiers and the enums the callers use.
namespace Tekla.Structures
{
    public partial class Identifier
    {
        public int ID;
        public System.Guid GUID = System.Guid.Empty;
        public Identifier() { }
        public Identifier(int id) { ID = id; }
        public bool IsValid() { return ID > 0; }
        public override bool Equals(object obj) { var o = obj as Identifier; return o != null && o.ID == ID; }
        public override int GetHashCode() { return ID; }
        public override string ToString() { return ID.ToString(); }
    }

    public enum PositionTypeEnum { BOX_PLANE = 0, COG_PLANE = 1, MIDDLE_PLANE = 2, COLLISION_PLANE = 3, GUSSET_PLANE = 4 }

    public enum AutoDirectionTypeEnum { AUTODIR_NA = 0, AUTODIR_BASIC = 1, AUTODIR_GLOBAL_Z = 2, AUTODIR_DETAIL = 3 }
}

// Namespaces the callers import without using a member (kept so their Imports resolve).
namespace Tekla.Structures.Filtering { public partial class FilterExpression { } }
namespace Tekla.Structures.Filtering.Categories { public partial class PartFilterExpressions { } }
namespace Tekla.Structures.Solid { public partial class FaceEnumerator { } }
namespace Tekla.Structures.Dialog { public partial class ApplicationFormBase { } }
namespace Tekla.Structures.Drawing.UI { public partial class DrawingObjectSelector { } }
namespace Tekla.Common.Geometry { public partial class GeometryConstants { } }
