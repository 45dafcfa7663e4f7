// Stand-in for the Xbim IFC toolkit: the classes of each schema (IFC2x3, IFC4, IFC4x3). The export code finds its
// entity classes by name in <schema namespace>.<name> (for example Xbim.Ifc4.Column), and uses the Kernel,
// GeometryResource, PropertyResource and MeasureResource classes directly; all share the implementations in
// Xbim.Ifc.Entities.
using System.Globalization;
using Xbim.Ifc4.Interfaces;
using E = Xbim.Ifc.Entities;

namespace Xbim.Ifc2x3
{
    public partial class Project : E.IfcProject { }
    public partial class Axis2Placement3D : E.IfcAxis2Placement3D { }
    public partial class LocalPlacement : E.IfcLocalPlacement { }
    public partial class Site : E.IfcSite { }
    public partial class Building : E.IfcBuilding { }
    public partial class BuildingStorey : E.IfcBuildingStorey { }
    public partial class RelAggregates : E.IfcRelAggregates { }
    public partial class LShapeProfileDef : E.IfcLShapeProfileDef { }
    public partial class Axis2Placement2D : E.IfcAxis2Placement2D { }
    public partial class Column : E.IfcColumn { }
    public partial class ProductDefinitionShape : E.IfcProductDefinitionShape { }
    public partial class ExtrudedAreaSolid : E.IfcExtrudedAreaSolid { }
    public partial class ShapeRepresentation : E.IfcShapeRepresentation { }
    public partial class ColourRgb : E.IfcColourRgb { }
    public partial class SurfaceStyleRendering : E.IfcSurfaceStyleRendering { }
    public partial class SurfaceStyle : E.IfcSurfaceStyle { }
    public partial class PresentationStyleAssignment : E.IfcPresentationStyleAssignment { }
    public partial class StyledItem : E.IfcStyledItem { }
    public partial class Material : E.IfcMaterial { }
    public partial class RelAssociatesMaterial : E.IfcRelAssociatesMaterial { }
    public partial class PropertySet : E.IfcPropertySet { }
    public partial class RelDefinesByProperties : E.IfcRelDefinesByProperties { }
    public partial class SIUnit : E.IfcSIUnit { }
    public partial class IfcRelContainedInSpatialStructure : E.IfcRelContainedInSpatialStructure { }
}
namespace Xbim.Ifc2x3.Kernel { public partial class IfcProject : E.IfcProject { } }
namespace Xbim.Ifc2x3.ProductExtension { public partial class IfcBuildingStorey : E.IfcBuildingStorey { } public partial class IfcSite : E.IfcSite { } public partial class IfcBuilding : E.IfcBuilding { } }
namespace Xbim.Ifc2x3.SharedBldgElements { public partial class IfcColumn : E.IfcColumn { } }
namespace Xbim.Ifc2x3.RepresentationResource { public partial class IfcShapeRepresentation : E.IfcShapeRepresentation { } public partial class IfcGeometricRepresentationContext : E.IfcGeometricRepresentationContext { } }
namespace Xbim.Ifc2x3.GeometryResource { public partial class IfcCartesianPoint : E.IfcCartesianPoint { } public partial class IfcDirection : E.IfcDirection { } }
namespace Xbim.Ifc2x3.PropertyResource { public partial class IfcPropertySingleValue : E.IfcPropertySingleValue { } }
namespace Xbim.Ifc2x3.MeasureResource
{
    public partial struct IfcLabel : IIfcValue
    {
        private readonly string _value;
        public IfcLabel(string value) { _value = value; }
        public static implicit operator IfcLabel(string value) { return new IfcLabel(value); }
        public static implicit operator string(IfcLabel label) { return label._value; }
        public override string ToString() { return _value; }
        public string ToStep() { return "IFCLABEL('" + (_value ?? string.Empty).Replace("'", "''") + "')"; }
    }

    public partial struct IfcLengthMeasure : IIfcValue
    {
        private readonly double _value;
        public IfcLengthMeasure(double value) { _value = value; }
        public static implicit operator IfcLengthMeasure(double value) { return new IfcLengthMeasure(value); }
        public static implicit operator double(IfcLengthMeasure m) { return m._value; }
        public override string ToString() { return _value.ToString(CultureInfo.InvariantCulture); }
        public string ToStep() { var r = _value.ToString("R", CultureInfo.InvariantCulture); if (r.IndexOfAny(new[] { '.', 'E' }) < 0) r += "."; return "IFCLENGTHMEASURE(" + r + ")"; }
    }
}
namespace Xbim.Ifc4
{
    public partial class Project : E.IfcProject { }
    public partial class Axis2Placement3D : E.IfcAxis2Placement3D { }
    public partial class LocalPlacement : E.IfcLocalPlacement { }
    public partial class Site : E.IfcSite { }
    public partial class Building : E.IfcBuilding { }
    public partial class BuildingStorey : E.IfcBuildingStorey { }
    public partial class RelAggregates : E.IfcRelAggregates { }
    public partial class LShapeProfileDef : E.IfcLShapeProfileDef { }
    public partial class Axis2Placement2D : E.IfcAxis2Placement2D { }
    public partial class Column : E.IfcColumn { }
    public partial class ProductDefinitionShape : E.IfcProductDefinitionShape { }
    public partial class ExtrudedAreaSolid : E.IfcExtrudedAreaSolid { }
    public partial class ShapeRepresentation : E.IfcShapeRepresentation { }
    public partial class ColourRgb : E.IfcColourRgb { }
    public partial class SurfaceStyleRendering : E.IfcSurfaceStyleRendering { }
    public partial class SurfaceStyle : E.IfcSurfaceStyle { }
    public partial class PresentationStyleAssignment : E.IfcPresentationStyleAssignment { }
    public partial class StyledItem : E.IfcStyledItem { }
    public partial class Material : E.IfcMaterial { }
    public partial class RelAssociatesMaterial : E.IfcRelAssociatesMaterial { }
    public partial class PropertySet : E.IfcPropertySet { }
    public partial class RelDefinesByProperties : E.IfcRelDefinesByProperties { }
    public partial class SIUnit : E.IfcSIUnit { }
    public partial class IfcRelContainedInSpatialStructure : E.IfcRelContainedInSpatialStructure { }
}
namespace Xbim.Ifc4.Kernel { public partial class IfcProject : E.IfcProject { } }
namespace Xbim.Ifc4.ProductExtension { public partial class IfcBuildingStorey : E.IfcBuildingStorey { } public partial class IfcSite : E.IfcSite { } public partial class IfcBuilding : E.IfcBuilding { } }
namespace Xbim.Ifc4.SharedBldgElements { public partial class IfcColumn : E.IfcColumn { } }
namespace Xbim.Ifc4.RepresentationResource { public partial class IfcShapeRepresentation : E.IfcShapeRepresentation { } public partial class IfcGeometricRepresentationContext : E.IfcGeometricRepresentationContext { } }
namespace Xbim.Ifc4.GeometryResource { public partial class IfcCartesianPoint : E.IfcCartesianPoint { } public partial class IfcDirection : E.IfcDirection { } }
namespace Xbim.Ifc4.PropertyResource { public partial class IfcPropertySingleValue : E.IfcPropertySingleValue { } }
namespace Xbim.Ifc4.MeasureResource
{
    public partial struct IfcLabel : IIfcValue
    {
        private readonly string _value;
        public IfcLabel(string value) { _value = value; }
        public static implicit operator IfcLabel(string value) { return new IfcLabel(value); }
        public static implicit operator string(IfcLabel label) { return label._value; }
        public override string ToString() { return _value; }
        public string ToStep() { return "IFCLABEL('" + (_value ?? string.Empty).Replace("'", "''") + "')"; }
    }

    public partial struct IfcLengthMeasure : IIfcValue
    {
        private readonly double _value;
        public IfcLengthMeasure(double value) { _value = value; }
        public static implicit operator IfcLengthMeasure(double value) { return new IfcLengthMeasure(value); }
        public static implicit operator double(IfcLengthMeasure m) { return m._value; }
        public override string ToString() { return _value.ToString(CultureInfo.InvariantCulture); }
        public string ToStep() { var r = _value.ToString("R", CultureInfo.InvariantCulture); if (r.IndexOfAny(new[] { '.', 'E' }) < 0) r += "."; return "IFCLENGTHMEASURE(" + r + ")"; }
    }
}
namespace Xbim.Ifc4x3
{
    public partial class Project : E.IfcProject { }
    public partial class Axis2Placement3D : E.IfcAxis2Placement3D { }
    public partial class LocalPlacement : E.IfcLocalPlacement { }
    public partial class Site : E.IfcSite { }
    public partial class Building : E.IfcBuilding { }
    public partial class BuildingStorey : E.IfcBuildingStorey { }
    public partial class RelAggregates : E.IfcRelAggregates { }
    public partial class LShapeProfileDef : E.IfcLShapeProfileDef { }
    public partial class Axis2Placement2D : E.IfcAxis2Placement2D { }
    public partial class Column : E.IfcColumn { }
    public partial class ProductDefinitionShape : E.IfcProductDefinitionShape { }
    public partial class ExtrudedAreaSolid : E.IfcExtrudedAreaSolid { }
    public partial class ShapeRepresentation : E.IfcShapeRepresentation { }
    public partial class ColourRgb : E.IfcColourRgb { }
    public partial class SurfaceStyleRendering : E.IfcSurfaceStyleRendering { }
    public partial class SurfaceStyle : E.IfcSurfaceStyle { }
    public partial class PresentationStyleAssignment : E.IfcPresentationStyleAssignment { }
    public partial class StyledItem : E.IfcStyledItem { }
    public partial class Material : E.IfcMaterial { }
    public partial class RelAssociatesMaterial : E.IfcRelAssociatesMaterial { }
    public partial class PropertySet : E.IfcPropertySet { }
    public partial class RelDefinesByProperties : E.IfcRelDefinesByProperties { }
    public partial class SIUnit : E.IfcSIUnit { }
    public partial class IfcRelContainedInSpatialStructure : E.IfcRelContainedInSpatialStructure { }
}
namespace Xbim.Ifc4x3.Kernel { public partial class IfcProject : E.IfcProject { } }
namespace Xbim.Ifc4x3.ProductExtension { public partial class IfcBuildingStorey : E.IfcBuildingStorey { } public partial class IfcSite : E.IfcSite { } public partial class IfcBuilding : E.IfcBuilding { } }
namespace Xbim.Ifc4x3.SharedBldgElements { public partial class IfcColumn : E.IfcColumn { } }
namespace Xbim.Ifc4x3.RepresentationResource { public partial class IfcShapeRepresentation : E.IfcShapeRepresentation { } public partial class IfcGeometricRepresentationContext : E.IfcGeometricRepresentationContext { } }
namespace Xbim.Ifc4x3.GeometryResource { public partial class IfcCartesianPoint : E.IfcCartesianPoint { } public partial class IfcDirection : E.IfcDirection { } }
namespace Xbim.Ifc4x3.PropertyResource { public partial class IfcPropertySingleValue : E.IfcPropertySingleValue { } }
namespace Xbim.Ifc4x3.MeasureResource
{
    public partial struct IfcLabel : IIfcValue
    {
        private readonly string _value;
        public IfcLabel(string value) { _value = value; }
        public static implicit operator IfcLabel(string value) { return new IfcLabel(value); }
        public static implicit operator string(IfcLabel label) { return label._value; }
        public override string ToString() { return _value; }
        public string ToStep() { return "IFCLABEL('" + (_value ?? string.Empty).Replace("'", "''") + "')"; }
    }

    public partial struct IfcLengthMeasure : IIfcValue
    {
        private readonly double _value;
        public IfcLengthMeasure(double value) { _value = value; }
        public static implicit operator IfcLengthMeasure(double value) { return new IfcLengthMeasure(value); }
        public static implicit operator double(IfcLengthMeasure m) { return m._value; }
        public override string ToString() { return _value.ToString(CultureInfo.InvariantCulture); }
        public string ToStep() { var r = _value.ToString("R", CultureInfo.InvariantCulture); if (r.IndexOfAny(new[] { '.', 'E' }) < 0) r += "."; return "IFCLENGTHMEASURE(" + r + ")"; }
    }
}
