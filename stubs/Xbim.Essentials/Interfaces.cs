// Stand-in for the Xbim IFC toolkit: the schema-neutral entity interfaces and enums (Xbim.Ifc4.Interfaces) with the
// members the export code reads and writes.
using System.Collections.Generic;
using Xbim.Common;

namespace Xbim.Ifc4.Interfaces
{
    public enum IfcProfileTypeEnum { CURVE, AREA }
    public enum IfcReflectanceMethodEnum { BLINN, FLAT, GLASS, MATT, METAL, MIRROR, PHONG, PLASTIC, STRAUSS, NOTDEFINED }
    public enum IfcSurfaceSide { POSITIVE, NEGATIVE, BOTH }
    public enum IfcUnitEnum { ABSORBEDDOSEUNIT, AREAUNIT, LENGTHUNIT, MASSUNIT, PLANEANGLEUNIT, TIMEUNIT, VOLUMEUNIT, USERDEFINED }
    public enum IfcSIPrefix { EXA, PETA, TERA, GIGA, MEGA, KILO, HECTO, DECA, DECI, CENTI, MILLI, MICRO, NANO, PICO, FEMTO, ATTO }
    public enum IfcSIUnitName { METRE, SQUARE_METRE, CUBIC_METRE, GRAM, SECOND, RADIAN, NEWTON, PASCAL }

    /// <summary>A typed value (measure, label) as it is written in the file.</summary>
    public interface IIfcValue { string ToStep(); }

    public interface IIfcRoot : IPersistEntity { string GlobalId { get; set; } string Name { get; set; } string Description { get; set; } }
    public interface IIfcObjectDefinition : IIfcRoot { }
    public interface IIfcObject : IIfcObjectDefinition { }
    public interface IIfcContext : IIfcObjectDefinition { }
    public interface IIfcProject : IIfcContext
    {
        List<IIfcRepresentationContext> RepresentationContexts { get; }
        IIfcUnitAssignment UnitsInContext { get; set; }
        void Initialize(ProjectUnits units);
    }
    public interface IIfcProduct : IIfcObject { IIfcObjectPlacement ObjectPlacement { get; set; } IIfcProductRepresentation Representation { get; set; } }
    public interface IIfcElement : IIfcProduct { }
    public interface IIfcColumn : IIfcElement { }
    public interface IIfcSpatialElement : IIfcProduct { }
    public interface IIfcSite : IIfcSpatialElement { }
    public interface IIfcBuilding : IIfcSpatialElement { }
    public interface IIfcBuildingStorey : IIfcSpatialElement { }

    public interface IIfcRelationship : IIfcRoot { }
    public interface IIfcRelAggregates : IIfcRelationship { IIfcObjectDefinition RelatingObject { get; set; } List<IIfcObjectDefinition> RelatedObjects { get; } }
    public interface IIfcRelContainedInSpatialStructure : IIfcRelationship { List<IIfcProduct> RelatedElements { get; } IIfcSpatialElement RelatingStructure { get; set; } }
    public interface IIfcRelAssociatesMaterial : IIfcRelationship { List<IIfcRoot> RelatedObjects { get; } IIfcMaterial RelatingMaterial { get; set; } }
    public interface IIfcRelDefinesByProperties : IIfcRelationship { List<IIfcObjectDefinition> RelatedObjects { get; } IIfcPropertySetDefinition RelatingPropertyDefinition { get; set; } }

    public interface IIfcPropertySetDefinition : IIfcRoot { }
    public interface IIfcPropertySet : IIfcPropertySetDefinition { List<IIfcProperty> HasProperties { get; } }
    public interface IIfcProperty : IPersistEntity { string Name { get; set; } string Description { get; set; } }
    public interface IIfcPropertySingleValue : IIfcProperty { IIfcValue NominalValue { get; set; } IIfcUnit Unit { get; set; } }

    public interface IIfcRepresentationItem : IPersistEntity { }
    public interface IIfcCartesianPoint : IIfcRepresentationItem { List<double> Coordinates { get; } double X { get; } double Y { get; } double Z { get; } void SetXYZ(double x, double y, double z); void SetXY(double x, double y); }
    public interface IIfcDirection : IIfcRepresentationItem { List<double> DirectionRatios { get; } double X { get; } double Y { get; } double Z { get; } void SetXYZ(double x, double y, double z); void SetXY(double x, double y); }
    public interface IIfcPlacement : IIfcRepresentationItem { IIfcCartesianPoint Location { get; set; } }
    public interface IIfcAxis2Placement : IPersistEntity { }
    public interface IIfcAxis2Placement3D : IIfcPlacement, IIfcAxis2Placement { IIfcDirection Axis { get; set; } IIfcDirection RefDirection { get; set; } }
    public interface IIfcAxis2Placement2D : IIfcPlacement, IIfcAxis2Placement { IIfcDirection RefDirection { get; set; } }
    public interface IIfcObjectPlacement : IPersistEntity { }
    public interface IIfcLocalPlacement : IIfcObjectPlacement { IIfcObjectPlacement PlacementRelTo { get; set; } IIfcAxis2Placement RelativePlacement { get; set; } }

    public interface IIfcProfileDef : IPersistEntity { IfcProfileTypeEnum ProfileType { get; set; } string ProfileName { get; set; } }
    public interface IIfcParameterizedProfileDef : IIfcProfileDef { IIfcAxis2Placement2D Position { get; set; } }
    public interface IIfcLShapeProfileDef : IIfcParameterizedProfileDef
    {
        double Depth { get; set; } double? Width { get; set; } double Thickness { get; set; }
        double? FilletRadius { get; set; } double? EdgeRadius { get; set; } double? LegSlope { get; set; }
    }
    public interface IIfcSolidModel : IIfcRepresentationItem { }
    public interface IIfcSweptAreaSolid : IIfcSolidModel { IIfcProfileDef SweptArea { get; set; } IIfcAxis2Placement3D Position { get; set; } }
    public interface IIfcExtrudedAreaSolid : IIfcSweptAreaSolid { IIfcDirection ExtrudedDirection { get; set; } double Depth { get; set; } }

    public interface IIfcRepresentationContext : IPersistEntity { string ContextIdentifier { get; set; } string ContextType { get; set; } }
    public interface IIfcGeometricRepresentationContext : IIfcRepresentationContext { int CoordinateSpaceDimension { get; set; } double? Precision { get; set; } IIfcAxis2Placement WorldCoordinateSystem { get; set; } }
    public interface IIfcRepresentation : IPersistEntity { IIfcRepresentationContext ContextOfItems { get; set; } string RepresentationIdentifier { get; set; } string RepresentationType { get; set; } List<IIfcRepresentationItem> Items { get; } }
    public interface IIfcShapeRepresentation : IIfcRepresentation { }
    public interface IIfcProductRepresentation : IPersistEntity { string Name { get; set; } string Description { get; set; } List<IIfcRepresentation> Representations { get; } }
    public interface IIfcProductDefinitionShape : IIfcProductRepresentation { }

    public interface IIfcColourRgb : IPersistEntity { string Name { get; set; } double Red { get; set; } double Green { get; set; } double Blue { get; set; } }
    public interface IIfcSurfaceStyleRendering : IPersistEntity { IIfcColourRgb SurfaceColour { get; set; } IfcReflectanceMethodEnum ReflectanceMethod { get; set; } }
    public interface IIfcSurfaceStyle : IPersistEntity { string Name { get; set; } IfcSurfaceSide Side { get; set; } List<IPersistEntity> Styles { get; } }
    public interface IIfcPresentationStyleAssignment : IPersistEntity { List<IPersistEntity> Styles { get; } }
    public interface IIfcStyledItem : IIfcRepresentationItem { IIfcRepresentationItem Item { get; set; } List<IPersistEntity> Styles { get; } string Name { get; set; } }
    public interface IIfcMaterial : IPersistEntity { string Name { get; set; } }

    public interface IIfcUnit : IPersistEntity { }
    public interface IIfcNamedUnit : IIfcUnit { IfcUnitEnum UnitType { get; set; } }
    public interface IIfcSIUnit : IIfcNamedUnit { IfcSIPrefix? Prefix { get; set; } IfcSIUnitName Name { get; set; } }
    public interface IIfcUnitAssignment : IPersistEntity { List<IIfcUnit> Units { get; } }
}
