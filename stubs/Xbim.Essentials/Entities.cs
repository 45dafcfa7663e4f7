// Stand-in for the Xbim IFC toolkit: the entity classes (one per IFC entity the export makes). Each keeps its
// attribute values; the STEP writer puts them out in the order they are declared here.
using System;
using System.Collections.Generic;
using Xbim.Common;
using Xbim.Ifc;
using Xbim.Ifc4.Interfaces;

namespace Xbim.Ifc.Entities
{
    public abstract partial class IfcRoot : PersistEntity, IIfcRoot
    {
        public string GlobalId { get; set; } = NewGlobalId();
        public string Name { get; set; }
        public string Description { get; set; }

        private const string Chars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$";

        /// <summary>A new GUID in the 22-character IFC form (2 bits, then 21 groups of 6 bits).</summary>
        internal static string NewGlobalId()
        {
            var b = Guid.NewGuid().ToByteArray();
            var bits = new System.Text.StringBuilder();
            foreach (var x in b) bits.Append(Convert.ToString(x, 2).PadLeft(8, '0'));
            var s = new System.Text.StringBuilder();
            s.Append(Chars[Convert.ToInt32(bits.ToString(0, 2), 2)]);
            for (int i = 2; i < 128; i += 6) s.Append(Chars[Convert.ToInt32(bits.ToString(i, 6), 2)]);
            return s.ToString();
        }
    }

    public abstract partial class IfcObjectDefinition : IfcRoot, IIfcObjectDefinition { }
    public abstract partial class IfcObject : IfcObjectDefinition, IIfcObject { public string ObjectType { get; set; } }

    public partial class IfcProject : IfcObject, IIfcProject
    {
        public string LongName { get; set; }
        public string Phase { get; set; }
        public List<IIfcRepresentationContext> RepresentationContexts { get; } = new List<IIfcRepresentationContext>();
        public IIfcUnitAssignment UnitsInContext { get; set; }

        /// <summary>Adds a 3D model context and the unit set (UK: millimetre lengths; else metres).</summary>
        public void Initialize(ProjectUnits units)
        {
            var inst = Model.Instances;
            var origin = inst.New<IfcAxis2Placement3D>(a => a.Location = inst.New<IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0)));
            RepresentationContexts.Add(inst.New<IfcGeometricRepresentationContext>(c =>
            {
                c.ContextIdentifier = "Body"; c.ContextType = "Model"; c.CoordinateSpaceDimension = 3; c.Precision = 1e-5; c.WorldCoordinateSystem = origin;
            }));
            var ua = inst.New<IfcUnitAssignment>();
            ua.Units.Add(inst.New<IfcSIUnit>(u => { u.UnitType = IfcUnitEnum.LENGTHUNIT; u.Name = IfcSIUnitName.METRE; if (units == ProjectUnits.SIUnitsUK) u.Prefix = IfcSIPrefix.MILLI; }));
            ua.Units.Add(inst.New<IfcSIUnit>(u => { u.UnitType = IfcUnitEnum.AREAUNIT; u.Name = IfcSIUnitName.SQUARE_METRE; }));
            ua.Units.Add(inst.New<IfcSIUnit>(u => { u.UnitType = IfcUnitEnum.VOLUMEUNIT; u.Name = IfcSIUnitName.CUBIC_METRE; }));
            ua.Units.Add(inst.New<IfcSIUnit>(u => { u.UnitType = IfcUnitEnum.PLANEANGLEUNIT; u.Name = IfcSIUnitName.RADIAN; }));
            UnitsInContext = ua;
        }
    }

    public abstract partial class IfcProduct : IfcObject, IIfcProduct
    {
        public IIfcObjectPlacement ObjectPlacement { get; set; }
        public IIfcProductRepresentation Representation { get; set; }
    }
    public partial class IfcColumn : IfcProduct, IIfcColumn { public string Tag { get; set; } }
    public abstract partial class IfcSpatialStructureElement : IfcProduct, IIfcSpatialElement { public string LongName { get; set; } }
    public partial class IfcSite : IfcSpatialStructureElement, IIfcSite { }
    public partial class IfcBuilding : IfcSpatialStructureElement, IIfcBuilding { }
    public partial class IfcBuildingStorey : IfcSpatialStructureElement, IIfcBuildingStorey { }

    public partial class IfcRelAggregates : IfcRoot, IIfcRelAggregates
    {
        public IIfcObjectDefinition RelatingObject { get; set; }
        public List<IIfcObjectDefinition> RelatedObjects { get; } = new List<IIfcObjectDefinition>();
    }
    public partial class IfcRelContainedInSpatialStructure : IfcRoot, IIfcRelContainedInSpatialStructure
    {
        public List<IIfcProduct> RelatedElements { get; } = new List<IIfcProduct>();
        public IIfcSpatialElement RelatingStructure { get; set; }
    }
    public partial class IfcRelAssociatesMaterial : IfcRoot, IIfcRelAssociatesMaterial
    {
        public List<IIfcRoot> RelatedObjects { get; } = new List<IIfcRoot>();
        public IIfcMaterial RelatingMaterial { get; set; }
    }
    public partial class IfcRelDefinesByProperties : IfcRoot, IIfcRelDefinesByProperties
    {
        public List<IIfcObjectDefinition> RelatedObjects { get; } = new List<IIfcObjectDefinition>();
        public IIfcPropertySetDefinition RelatingPropertyDefinition { get; set; }
    }
    public partial class IfcPropertySet : IfcRoot, IIfcPropertySet { public List<IIfcProperty> HasProperties { get; } = new List<IIfcProperty>(); }

    public partial class IfcPropertySingleValue : PersistEntity, IIfcPropertySingleValue
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public IIfcValue NominalValue { get; set; }
        public IIfcUnit Unit { get; set; }
    }

    public partial class IfcCartesianPoint : PersistEntity, IIfcCartesianPoint
    {
        public List<double> Coordinates { get; } = new List<double>();
        [NotStep] public double X { get { return Coordinates.Count > 0 ? Coordinates[0] : 0; } }
        [NotStep] public double Y { get { return Coordinates.Count > 1 ? Coordinates[1] : 0; } }
        [NotStep] public double Z { get { return Coordinates.Count > 2 ? Coordinates[2] : 0; } }
        public void SetXYZ(double x, double y, double z) { Coordinates.Clear(); Coordinates.Add(x); Coordinates.Add(y); Coordinates.Add(z); }
        public void SetXY(double x, double y) { Coordinates.Clear(); Coordinates.Add(x); Coordinates.Add(y); }
    }

    public partial class IfcDirection : PersistEntity, IIfcDirection
    {
        public List<double> DirectionRatios { get; } = new List<double>();
        [NotStep] public double X { get { return DirectionRatios.Count > 0 ? DirectionRatios[0] : 0; } }
        [NotStep] public double Y { get { return DirectionRatios.Count > 1 ? DirectionRatios[1] : 0; } }
        [NotStep] public double Z { get { return DirectionRatios.Count > 2 ? DirectionRatios[2] : 0; } }
        public void SetXYZ(double x, double y, double z) { DirectionRatios.Clear(); DirectionRatios.Add(x); DirectionRatios.Add(y); DirectionRatios.Add(z); }
        public void SetXY(double x, double y) { DirectionRatios.Clear(); DirectionRatios.Add(x); DirectionRatios.Add(y); }
    }

    public partial class IfcAxis2Placement3D : PersistEntity, IIfcAxis2Placement3D
    {
        public IIfcCartesianPoint Location { get; set; }
        public IIfcDirection Axis { get; set; }
        public IIfcDirection RefDirection { get; set; }
    }
    public partial class IfcAxis2Placement2D : PersistEntity, IIfcAxis2Placement2D
    {
        public IIfcCartesianPoint Location { get; set; }
        public IIfcDirection RefDirection { get; set; }
    }
    public partial class IfcLocalPlacement : PersistEntity, IIfcLocalPlacement
    {
        public IIfcObjectPlacement PlacementRelTo { get; set; }
        public IIfcAxis2Placement RelativePlacement { get; set; }
    }

    public partial class IfcLShapeProfileDef : PersistEntity, IIfcLShapeProfileDef
    {
        public IfcProfileTypeEnum ProfileType { get; set; }
        public string ProfileName { get; set; }
        public IIfcAxis2Placement2D Position { get; set; }
        public double Depth { get; set; }
        public double? Width { get; set; }
        public double Thickness { get; set; }
        public double? FilletRadius { get; set; }
        public double? EdgeRadius { get; set; }
        public double? LegSlope { get; set; }
    }
    public partial class IfcExtrudedAreaSolid : PersistEntity, IIfcExtrudedAreaSolid
    {
        public IIfcProfileDef SweptArea { get; set; }
        public IIfcAxis2Placement3D Position { get; set; }
        public IIfcDirection ExtrudedDirection { get; set; }
        public double Depth { get; set; }
    }

    public partial class IfcGeometricRepresentationContext : PersistEntity, IIfcGeometricRepresentationContext
    {
        public string ContextIdentifier { get; set; }
        public string ContextType { get; set; }
        public int CoordinateSpaceDimension { get; set; }
        public double? Precision { get; set; }
        public IIfcAxis2Placement WorldCoordinateSystem { get; set; }
    }
    public partial class IfcShapeRepresentation : PersistEntity, IIfcShapeRepresentation
    {
        public IIfcRepresentationContext ContextOfItems { get; set; }
        public string RepresentationIdentifier { get; set; }
        public string RepresentationType { get; set; }
        public List<IIfcRepresentationItem> Items { get; } = new List<IIfcRepresentationItem>();
    }
    public partial class IfcProductDefinitionShape : PersistEntity, IIfcProductDefinitionShape
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public List<IIfcRepresentation> Representations { get; } = new List<IIfcRepresentation>();
    }

    public partial class IfcColourRgb : PersistEntity, IIfcColourRgb
    {
        public string Name { get; set; }
        public double Red { get; set; }
        public double Green { get; set; }
        public double Blue { get; set; }
    }
    public partial class IfcSurfaceStyleRendering : PersistEntity, IIfcSurfaceStyleRendering
    {
        public IIfcColourRgb SurfaceColour { get; set; }
        public IfcReflectanceMethodEnum ReflectanceMethod { get; set; }
    }
    public partial class IfcSurfaceStyle : PersistEntity, IIfcSurfaceStyle
    {
        public string Name { get; set; }
        public IfcSurfaceSide Side { get; set; }
        public List<IPersistEntity> Styles { get; } = new List<IPersistEntity>();
    }
    public partial class IfcPresentationStyleAssignment : PersistEntity, IIfcPresentationStyleAssignment
    {
        public List<IPersistEntity> Styles { get; } = new List<IPersistEntity>();
    }
    public partial class IfcStyledItem : PersistEntity, IIfcStyledItem
    {
        public IIfcRepresentationItem Item { get; set; }
        public List<IPersistEntity> Styles { get; } = new List<IPersistEntity>();
        public string Name { get; set; }
    }
    public partial class IfcMaterial : PersistEntity, IIfcMaterial { public string Name { get; set; } }

    public partial class IfcSIUnit : PersistEntity, IIfcSIUnit
    {
        public IfcUnitEnum UnitType { get; set; }
        public IfcSIPrefix? Prefix { get; set; }
        public IfcSIUnitName Name { get; set; }
    }
    public partial class IfcUnitAssignment : PersistEntity, IIfcUnitAssignment { public List<IIfcUnit> Units { get; } = new List<IIfcUnit>(); }
}
