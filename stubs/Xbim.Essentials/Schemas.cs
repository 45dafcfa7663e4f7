// Stand-in for the Xbim IFC toolkit: the entity classes of each schema (IFC2x3, IFC4, IFC4x3), laid out as
// Xbim.<schema>.<resource>.Ifc<Name> after the IFC schema's resource groups. All share the implementations in
// Xbim.Ifc.Entities. Measures (IfcLabel, IfcLengthMeasure) are per schema too.
using System.Globalization;
using Xbim.Ifc4.Interfaces;
using E = Xbim.Ifc.Entities;

namespace Xbim.Ifc2x3.Kernel
{
    public partial class IfcProject : E.IfcProject { }
    public partial class IfcRelAggregates : E.IfcRelAggregates { }
    public partial class IfcRelDefinesByProperties : E.IfcRelDefinesByProperties { }
    public partial class IfcPropertySet : E.IfcPropertySet { }
}
namespace Xbim.Ifc2x3.ProductExtension
{
    public partial class IfcSite : E.IfcSite { }
    public partial class IfcBuilding : E.IfcBuilding { }
    public partial class IfcBuildingStorey : E.IfcBuildingStorey { }
    public partial class IfcRelContainedInSpatialStructure : E.IfcRelContainedInSpatialStructure { }
    public partial class IfcRelAssociatesMaterial : E.IfcRelAssociatesMaterial { }
    public partial class IfcLocalPlacement : E.IfcLocalPlacement { }
}
namespace Xbim.Ifc2x3.SharedBldgElements
{
    public partial class IfcColumn : E.IfcColumn { }
}
namespace Xbim.Ifc2x3.GeometryResource
{
    public partial class IfcCartesianPoint : E.IfcCartesianPoint { }
    public partial class IfcDirection : E.IfcDirection { }
    public partial class IfcAxis2Placement3D : E.IfcAxis2Placement3D { }
    public partial class IfcAxis2Placement2D : E.IfcAxis2Placement2D { }
}
namespace Xbim.Ifc2x3.GeometricModelResource
{
    public partial class IfcExtrudedAreaSolid : E.IfcExtrudedAreaSolid { }
}
namespace Xbim.Ifc2x3.ProfileResource
{
    public partial class IfcLShapeProfileDef : E.IfcLShapeProfileDef { }
}
namespace Xbim.Ifc2x3.RepresentationResource
{
    public partial class IfcShapeRepresentation : E.IfcShapeRepresentation { }
    public partial class IfcGeometricRepresentationContext : E.IfcGeometricRepresentationContext { }
    public partial class IfcProductDefinitionShape : E.IfcProductDefinitionShape { }
}
namespace Xbim.Ifc2x3.PresentationAppearanceResource
{
    public partial class IfcSurfaceStyleRendering : E.IfcSurfaceStyleRendering { }
    public partial class IfcSurfaceStyle : E.IfcSurfaceStyle { }
    public partial class IfcPresentationStyleAssignment : E.IfcPresentationStyleAssignment { }
    public partial class IfcStyledItem : E.IfcStyledItem { }
}
namespace Xbim.Ifc2x3.PresentationResource
{
    public partial class IfcColourRgb : E.IfcColourRgb { }
}
namespace Xbim.Ifc2x3.MaterialResource
{
    public partial class IfcMaterial : E.IfcMaterial { }
}
namespace Xbim.Ifc2x3.PropertyResource
{
    public partial class IfcPropertySingleValue : E.IfcPropertySingleValue { }
}
namespace Xbim.Ifc2x3.MeasureResource
{
    public partial class IfcSIUnit : E.IfcSIUnit { }
    public partial class IfcUnitAssignment : E.IfcUnitAssignment { }

    public partial struct IfcLabel : IIfcValue
    {
        private readonly string _value;
        public IfcLabel(string value) { _value = value; }
        public static implicit operator IfcLabel(string value) { return new IfcLabel(value); }
        public static implicit operator string(IfcLabel label) { return label._value; }
        public override string ToString() { return _value; }
        public string ToStep() { return "IFCLABEL(" + Xbim.Ifc.StepWriter.Str(_value ?? string.Empty) + ")"; }
    }

    public partial struct IfcLengthMeasure : IIfcValue
    {
        private readonly double _value;
        public IfcLengthMeasure(double value) { _value = value; }
        public static implicit operator IfcLengthMeasure(double value) { return new IfcLengthMeasure(value); }
        public static implicit operator double(IfcLengthMeasure m) { return m._value; }
        public override string ToString() { return _value.ToString(CultureInfo.InvariantCulture); }
        public string ToStep() { return "IFCLENGTHMEASURE(" + Xbim.Ifc.StepWriter.Real(_value) + ")"; }
    }
}
namespace Xbim.Ifc4.Kernel
{
    public partial class IfcProject : E.IfcProject { }
    public partial class IfcRelAggregates : E.IfcRelAggregates { }
    public partial class IfcRelDefinesByProperties : E.IfcRelDefinesByProperties { }
    public partial class IfcPropertySet : E.IfcPropertySet { }
}
namespace Xbim.Ifc4.ProductExtension
{
    public partial class IfcSite : E.IfcSite { }
    public partial class IfcBuilding : E.IfcBuilding { }
    public partial class IfcBuildingStorey : E.IfcBuildingStorey { }
    public partial class IfcRelContainedInSpatialStructure : E.IfcRelContainedInSpatialStructure { }
    public partial class IfcRelAssociatesMaterial : E.IfcRelAssociatesMaterial { }
    public partial class IfcLocalPlacement : E.IfcLocalPlacement { }
}
namespace Xbim.Ifc4.SharedBldgElements
{
    public partial class IfcColumn : E.IfcColumn { }
}
namespace Xbim.Ifc4.GeometryResource
{
    public partial class IfcCartesianPoint : E.IfcCartesianPoint { }
    public partial class IfcDirection : E.IfcDirection { }
    public partial class IfcAxis2Placement3D : E.IfcAxis2Placement3D { }
    public partial class IfcAxis2Placement2D : E.IfcAxis2Placement2D { }
}
namespace Xbim.Ifc4.GeometricModelResource
{
    public partial class IfcExtrudedAreaSolid : E.IfcExtrudedAreaSolid { }
}
namespace Xbim.Ifc4.ProfileResource
{
    public partial class IfcLShapeProfileDef : E.IfcLShapeProfileDef { }
}
namespace Xbim.Ifc4.RepresentationResource
{
    public partial class IfcShapeRepresentation : E.IfcShapeRepresentation { }
    public partial class IfcGeometricRepresentationContext : E.IfcGeometricRepresentationContext { }
    public partial class IfcProductDefinitionShape : E.IfcProductDefinitionShape { }
}
namespace Xbim.Ifc4.PresentationAppearanceResource
{
    public partial class IfcSurfaceStyleRendering : E.IfcSurfaceStyleRendering { }
    public partial class IfcSurfaceStyle : E.IfcSurfaceStyle { }
    public partial class IfcPresentationStyleAssignment : E.IfcPresentationStyleAssignment { }
    public partial class IfcStyledItem : E.IfcStyledItem { }
}
namespace Xbim.Ifc4.PresentationResource
{
    public partial class IfcColourRgb : E.IfcColourRgb { }
}
namespace Xbim.Ifc4.MaterialResource
{
    public partial class IfcMaterial : E.IfcMaterial { }
}
namespace Xbim.Ifc4.PropertyResource
{
    public partial class IfcPropertySingleValue : E.IfcPropertySingleValue { }
}
namespace Xbim.Ifc4.MeasureResource
{
    public partial class IfcSIUnit : E.IfcSIUnit { }
    public partial class IfcUnitAssignment : E.IfcUnitAssignment { }

    public partial struct IfcLabel : IIfcValue
    {
        private readonly string _value;
        public IfcLabel(string value) { _value = value; }
        public static implicit operator IfcLabel(string value) { return new IfcLabel(value); }
        public static implicit operator string(IfcLabel label) { return label._value; }
        public override string ToString() { return _value; }
        public string ToStep() { return "IFCLABEL(" + Xbim.Ifc.StepWriter.Str(_value ?? string.Empty) + ")"; }
    }

    public partial struct IfcLengthMeasure : IIfcValue
    {
        private readonly double _value;
        public IfcLengthMeasure(double value) { _value = value; }
        public static implicit operator IfcLengthMeasure(double value) { return new IfcLengthMeasure(value); }
        public static implicit operator double(IfcLengthMeasure m) { return m._value; }
        public override string ToString() { return _value.ToString(CultureInfo.InvariantCulture); }
        public string ToStep() { return "IFCLENGTHMEASURE(" + Xbim.Ifc.StepWriter.Real(_value) + ")"; }
    }
}
namespace Xbim.Ifc4x3.Kernel
{
    public partial class IfcProject : E.IfcProject { }
    public partial class IfcRelAggregates : E.IfcRelAggregates { }
    public partial class IfcRelDefinesByProperties : E.IfcRelDefinesByProperties { }
    public partial class IfcPropertySet : E.IfcPropertySet { }
}
namespace Xbim.Ifc4x3.ProductExtension
{
    public partial class IfcSite : E.IfcSite { }
    public partial class IfcBuilding : E.IfcBuilding { }
    public partial class IfcBuildingStorey : E.IfcBuildingStorey { }
    public partial class IfcRelContainedInSpatialStructure : E.IfcRelContainedInSpatialStructure { }
    public partial class IfcRelAssociatesMaterial : E.IfcRelAssociatesMaterial { }
    public partial class IfcLocalPlacement : E.IfcLocalPlacement { }
}
namespace Xbim.Ifc4x3.SharedBldgElements
{
    public partial class IfcColumn : E.IfcColumn { }
}
namespace Xbim.Ifc4x3.GeometryResource
{
    public partial class IfcCartesianPoint : E.IfcCartesianPoint { }
    public partial class IfcDirection : E.IfcDirection { }
    public partial class IfcAxis2Placement3D : E.IfcAxis2Placement3D { }
    public partial class IfcAxis2Placement2D : E.IfcAxis2Placement2D { }
}
namespace Xbim.Ifc4x3.GeometricModelResource
{
    public partial class IfcExtrudedAreaSolid : E.IfcExtrudedAreaSolid { }
}
namespace Xbim.Ifc4x3.ProfileResource
{
    public partial class IfcLShapeProfileDef : E.IfcLShapeProfileDef { }
}
namespace Xbim.Ifc4x3.RepresentationResource
{
    public partial class IfcShapeRepresentation : E.IfcShapeRepresentation { }
    public partial class IfcGeometricRepresentationContext : E.IfcGeometricRepresentationContext { }
    public partial class IfcProductDefinitionShape : E.IfcProductDefinitionShape { }
}
namespace Xbim.Ifc4x3.PresentationAppearanceResource
{
    public partial class IfcSurfaceStyleRendering : E.IfcSurfaceStyleRendering { }
    public partial class IfcSurfaceStyle : E.IfcSurfaceStyle { }
    public partial class IfcPresentationStyleAssignment : E.IfcPresentationStyleAssignment { }
    public partial class IfcStyledItem : E.IfcStyledItem { }
}
namespace Xbim.Ifc4x3.PresentationResource
{
    public partial class IfcColourRgb : E.IfcColourRgb { }
}
namespace Xbim.Ifc4x3.MaterialResource
{
    public partial class IfcMaterial : E.IfcMaterial { }
}
namespace Xbim.Ifc4x3.PropertyResource
{
    public partial class IfcPropertySingleValue : E.IfcPropertySingleValue { }
}
namespace Xbim.Ifc4x3.MeasureResource
{
    public partial class IfcSIUnit : E.IfcSIUnit { }
    public partial class IfcUnitAssignment : E.IfcUnitAssignment { }

    public partial struct IfcLabel : IIfcValue
    {
        private readonly string _value;
        public IfcLabel(string value) { _value = value; }
        public static implicit operator IfcLabel(string value) { return new IfcLabel(value); }
        public static implicit operator string(IfcLabel label) { return label._value; }
        public override string ToString() { return _value; }
        public string ToStep() { return "IFCLABEL(" + Xbim.Ifc.StepWriter.Str(_value ?? string.Empty) + ")"; }
    }

    public partial struct IfcLengthMeasure : IIfcValue
    {
        private readonly double _value;
        public IfcLengthMeasure(double value) { _value = value; }
        public static implicit operator IfcLengthMeasure(double value) { return new IfcLengthMeasure(value); }
        public static implicit operator double(IfcLengthMeasure m) { return m._value; }
        public override string ToString() { return _value.ToString(CultureInfo.InvariantCulture); }
        public string ToStep() { return "IFCLENGTHMEASURE(" + Xbim.Ifc.StepWriter.Real(_value) + ")"; }
    }
}
