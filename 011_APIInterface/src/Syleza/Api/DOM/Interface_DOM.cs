using System.Linq;

namespace Syleza.Api.DOM
{
    //
    // Summary:
    //     Contains all the types of the GW-specific objects.
    public enum GwObjectType
    {
        //
        // Summary:
        //     GW-specific object is a job.
        Job = 0,
        //
        // Summary:
        //     GW-specific object is a profile.
        Profile = 1,
        //
        // Summary:
        //     GW-specific object is a plate.
        Plate = 2,
        //
        // Summary:
        //     GW-specific object is a bolt.
        Bolt = 3,
        //
        // Summary:
        //     GW-specific object is a weld.
        Weld = 4,
        //
        // Summary:
        //     GW-specific object is a hole.
        Hole = 5,
        //
        // Summary:
        //     GW-specific object is a structural connection.
        StructuralConnection = 6,
        //
        // Summary:
        //     GW-specific object is an assembly.
        Assembly = 7,
        //
        // Summary:
        //     GW-specific object is a phase.
        Phase = 8,
        //
        // Summary:
        //     GW-specific object is a grid.
        Grid = 9,
        //
        // Summary:
        //     GW-specific object is a plane.
        Plane = 10,
        //
        // Summary:
        //     GW-specific object is a node.
        Node = 11,
        //
        // Summary:
        //     GW-specific object is a steel part.
        SteelPart = 12,
        //
        // Summary:
        //     GW-specific object is a detailing.
        DetailingStatus = 13,
        //
        // Summary:
        //     GW-specific object is a FabricationGeometryElement.
        FabricationGeometryElement = 14,
        //
        // Summary:
        //     GW-specific object is a DesignDataSet.
        DesignDataSet = 15,
        //
        // Summary:
        //     GW-specific object is a DesignDataElement.
        DesignDataElement = 16,
        //
        // Summary:
        //     GW-specific object is a Point.
        Point = 17,
        //
        // Summary:
        //     GW-specific object is a GridEL.
        GridEL = 18,
        //
        // Summary:
        //     GW-specific object is a GridFA.
        GridFA = 19,
        //
        // Summary:
        //     GW-specific object is a weldDefinition.
        weldDefinition = 20,
        //
        // Summary:
        //     GW-specific object is a Unknown.
        Unknown = 21
    }
}

namespace Syleza.Api.CreationService
{
    //
    // Summary:
    //     Enumerates the viewing directions of the 3D Model View.
    public enum BmfViewDirection
    {
        //
        // Summary:
        //     3D Model View viewed from left.
        Left = 1,
        //
        // Summary:
        //     3D Model View viewed from right.
        Right = 2,
        //
        // Summary:
        //     3D Model View viewed from top.
        Top = 3,
        //
        // Summary:
        //     3D Model View viewed from bottom.
        Bottom = 4,
        //
        // Summary:
        //     3D Model View viewed from front.
        Front = 5,
        //
        // Summary:
        //     3D Model View viewed from back.
        Back = 6
    }
}
