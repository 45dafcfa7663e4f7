// Stand-in for the CAD host's catalog API (Tekla.Structures.Catalogs): profile and material catalogs, held in memory.
using System.Collections;
using System.Collections.Generic;

namespace Tekla.Structures.Catalogs
{
    public partial class ProfileItemParameter
    {
        public string Property { get; set; } = string.Empty;
        public double Value { get; set; }
    }

    public partial class ProfileItem
    {
        public enum ProfileItemTypeEnum { PROFILE_UNKNOWN = 0, PROFILE_I = 1, PROFILE_L = 2, PROFILE_Z = 3, PROFILE_U = 4, PROFILE_PL = 5, PROFILE_D = 6, PROFILE_PD = 7, PROFILE_P = 8, PROFILE_C = 9, PROFILE_T = 10 }
        public ProfileItemTypeEnum ProfileItemType { get; set; }
        public ArrayList aProfileItemParameters { get; set; } = new ArrayList();
    }

    public partial class LibraryProfileItem : ProfileItem
    {
        public string ProfileName { get; set; } = string.Empty;
    }

    public partial class MaterialItem
    {
        public enum MaterialItemTypeEnum { MATERIAL_UNDEFINED = 0, MATERIAL_STEEL = 1, MATERIAL_CONCRETE = 2, MATERIAL_TIMBER = 3, MATERIAL_MISC = 4 }
        public MaterialItemTypeEnum Type { get; set; }
        public string MaterialName { get; set; } = string.Empty;
    }

    public partial class ProfileItemEnumerator : IEnumerator
    {
        private readonly List<ProfileItem> _items; private int _i = -1;
        public ProfileItemEnumerator(IEnumerable<ProfileItem> items) { _items = new List<ProfileItem>(items); }
        public ProfileItem Current { get { return _items[_i]; } }
        object IEnumerator.Current { get { return Current; } }
        public bool MoveNext() { return ++_i < _items.Count; }
        public void Reset() { _i = -1; }
    }

    public partial class MaterialItemEnumerator : IEnumerator
    {
        private readonly List<MaterialItem> _items; private int _i = -1;
        public MaterialItemEnumerator(IEnumerable<MaterialItem> items) { _items = new List<MaterialItem>(items); }
        public MaterialItem Current { get { return _items[_i]; } }
        object IEnumerator.Current { get { return Current; } }
        public bool MoveNext() { return ++_i < _items.Count; }
        public void Reset() { _i = -1; }
    }

    /// <summary>The host's catalogs; here two in-memory lists (empty until something is added).</summary>
    public partial class CatalogHandler
    {
        public static readonly List<ProfileItem> Profiles = new List<ProfileItem>();
        public static readonly List<MaterialItem> Materials = new List<MaterialItem>();
        public bool GetConnectionStatus() { return true; }
        public ProfileItemEnumerator GetProfileItems() { return new ProfileItemEnumerator(Profiles); }
        public MaterialItemEnumerator GetMaterialItems() { return new MaterialItemEnumerator(Materials); }
    }
}
