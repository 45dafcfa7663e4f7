using System;
using System.Linq;

namespace API_Interface.Geometry
{
    /// <summary>Enumeration for the cardinal point of a 2D plane.
    /// Normal viewing direction is from the side of Right, Front, Up in the X, Y, Z axes.
    /// </summary>
    public enum CardinalPoint
    {
        /// <summary>Cardinal point of a 2D plane, top left.</summary>
        TopLeft = 1,
        /// <summary>Cardinal point of a 2D plane, top center.</summary>
        TopCenter = 2,
        /// <summary>Cardinal point of a 2D plane, top right.</summary>
        TopRight = 3,
        /// <summary>Cardinal point of a 2D plane, middle left.</summary>
        MiddleLeft = 4,
        /// <summary>Cardinal point of a 2D plane, middle center.</summary>
        MiddleCenter = 5,
        /// <summary>Cardinal point of a 2D plane, middle right.</summary>
        MiddleRight = 6,
        /// <summary>Cardinal point of a 2D plane, bottom left.</summary>
        BottomLeft = 7,
        /// <summary>Cardinal point of a 2D plane, bottom center.</summary>
        BottomCenter = 8,
        /// <summary>Cardinal point of a 2D plane, bottom right.</summary>
        BottomRight = 9
    }

    /// <summary>Enumeration for the cardinal edge position for 2D plane.</summary>
    public enum CardinalEdge
    {
        /// <summary>Cardinal position of the top edge.</summary>
        Top = 1,
        /// <summary>Cardinal position of the middle edge.</summary>
        Middle = 2,
        /// <summary>Cardinal position of the bottom edge.</summary>
        Bottom = 3,
    }

    /// <summary>Enumeration for the side of the cut waste.</summary>
    public enum CutWasteSide
    {
        /// <summary>Cut waste on the right or back portion of the plane.</summary>
        RightOrBack = 1,
        /// <summary>Cut waste on the left or forward portion of the plane.</summary>
        LeftOrFront = 2,
    }

    /// <summary>Enumeration for the view directions, into or from outside.</summary>
    public enum ViewDirection
    {
        /// <summary>View from outside direction from a point of reference.</summary>
        FromOutside = 0,
        /// <summary>View from inside direction from a point of reference.</summary>
        FromInside = 1,
    }

    /// <summary>Enumeration for the adapting type.</summary>
    public enum AdaptType
    {
        /// <summary>Use plan surface as cutting tool.</summary>
        Surface = 1,
        /// <summary>Use a 3D hull as cutting tool.</summary>
        Hull = 2,
        /// <summary>Use extrema of profile as cutting tool.</summary>
        Extrema = 3,
    }

    /// <summary>Enumeration for the action type of a command sequence.</summary>
    public enum CommandsActionType
    {
        /// <summary>Single command action.</summary>
        Single = 1,
        /// <summary>Start of a command sequence.</summary>
        Start = 2,
        /// <summary>Continuation of a command sequence.</summary>
        Continue = 3,
        /// <summary>End of a command sequence.</summary>
        End = 4,
    }

    /// <summary>Enumeration for the coordinate types.</summary>
    public enum CoordinateType
    {
        /// <summary>No coordinate type.</summary>
        Empty = 0,
        /// <summary>Global coordinates.</summary>
        Global = 1,
        /// <summary>Local coordinates.</summary>
        Local = 2,
        /// <summary>Global and local coordinates mixed.</summary>
        Mixed = 3,
    }

    /// <summary>
    /// Containes all the types of element's 3D body.
    /// </summary>
    public enum Elm3DType
    {
        /// <summary>3D element is a profile.</summary>
        Profile = 0,
        /// <summary>3D element is a plate.</summary>
        Plate = 1,
        /// <summary>3D element is a bolt.</summary>
        Bolt = 2,
        /// <summary>3D element is a weld.</summary>
        Weld = 3,
        /// <summary>3D element is a structure.</summary>
        Struct = 4,
        /// <summary>3D element is a database graphic.</summary>
        DbGrafic = 5,
    }

    /// <summary>Enumeration for the types of model elements.</summary>
    public enum ModelElementType
    {
        /// <summary>All model elements.</summary>
        All = 0,
        /// <summary>Model element is a beam.</summary>
        Beam = 1,
        /// <summary>Model element is a bolt.</summary>
        Bolt = 2,
        /// <summary>Model element is a weld.</summary>
        Weld = 3,
        /// <summary>Model element is a structure.</summary>
        Stru = 4,
        /// <summary>Model element is a database graphic.</summary>
        Dbgr = 5,
    }

    /// <summary>Types of available planes of a local coordinate systems.</summary>
    public enum Plane3DType
    {
        /// <summary>Local coordinate system with a XZ plane.
        /// Plane placed at Origin point determined by the parameters of the local coordinate system.</summary>
        PlacementZX = 0,
        /// <summary>Local coordinate system with a XZ plane.
        /// Plane placed at Central point of minimum enclosure (from Marking Station) of an object
        /// determined by the parameters of the local coordinate system.</summary>
        PlacementZXC = 1,
        /// <summary>Local coordinate system with a XZ plane.
        /// Plane is placed in the Global Origin.</summary>
        GlobalZX = 2,
        /// <summary>Local coordinate system with a XY plane.
        /// Plane placed at Origin point determined by the parameters of the local coordinate system.</summary>
        PlacementXY = 3,
        /// <summary>Local coordinate system with a XY plane.
        /// Plane placed at Central point of minimum enclosure (from Marking Station) of an object
        /// determined by the parameters of the local coordinate system.</summary>
        PlacementXYC = 4,
        /// <summary>Local coordinate system with a XY plane.
        /// Plane is placed in the Global Origin.</summary>
        GlobalXY = 5,
        /// <summary>Local coordinate system directed in X-axis.</summary>
        PlacementZ = 6,
    }

    /// <summary>Enumeration for the vector normalization types.
    /// If no valid value is selected the automatic normalization is applied.
    /// </summary>
    public enum NormalizationType
    {
        /// <summary>Reference system determined by normal vector only.
        /// First axis (X-axis) follows the direction of normal vector,
        /// second axis (Y-axis) is closest possible to global axis and third axis (Z-axis) is normal to the first vector and the closest to vertical axis.
        /// In practice the normalization is Z-axis (vertical) dependent.
        /// </summary>
        SingleVector = 0,
        /// <summary>Reference system determined by two vectors.
        /// First axis (X-axis) follows the direction of first vector, second axis (Y-axis) is normal to two vectors and the third axis (Z-axis) is normal to the first vector.
        /// In practice the normalization in X-axis is dependent and the other two axes (Y and Z) follow the direction of first and second vectors.
        /// </summary>
        TwoVectors = 1,
        /// <summary>Reference system determined by two vectors that are parallel.
        /// First axis (X-axis) follows the direction of the positive vector of the three empty axes.
        /// Second and third axes (Y and Z) are the closest possible to global axes.
        /// In practice the normalization is dependent on three axis (X, Y and Z).
        /// </summary>
        TwoParallelVectors = 2,
        /// <summary>Reference system determined by two vectors oriented in the same direction (in line).
        /// First axis (X-axis) is in driven by filling (drawing) of vectors direction, second axis (Y-axis) is the closest axis of the global coordinate system orthogonal to the X-axis with dependent resolution.
        /// Third axis (Z-axis) is normal to the first vector and the closest to vertical axis.
        /// In practice the normalization in X-axis is dependent and the Y-axis follows the drawing direction.
        /// </summary>
        TwoInLineVectors = 3,
        /// <summary>Reference system is determined automatically by selecting two vectors depended on the number and types of selected vectors.
        /// Single vector => single vector normalization,
        /// Two vectors => two vectors normalization,
        /// More than two vectors => two in line vectors normalization.
        /// </summary>
        Automatic = 4,
    }

    /// <summary>Enumeration for the orientation of vector directions.</summary>
    public enum VectorDirection
    {
        /// <summary>Vector is points towards the positive direction of the reference system.</summary>
        OrientationNo = 0,
        /// <summary>Vector is pointing in X-axis.</summary>
        OrientationInX = 1,
        /// <summary>Vector is pointing in Y-axis.</summary>
        OrientationInY = 2,
        /// <summary>Vector is pointing in Z-axis.</summary>
        OrientationInZ = 3,
    }

    /// <summary>Enumeration for the direction change of vector directions.</summary>
    public enum VectorDirectionChange
    {
        /// <summary>Vector is pointing in positive direction of the axis.</summary>
        PositiveDirection = 0,
        /// <summary>Vector is pointing in negative direction of the axis.</summary>
        NegativeDirection = 1,
    }

    /// <summary>Enumeration for the selection of vector creation.</summary>
    public enum VectorSelectionType
    {
        /// <summary>Selection of first and reference plane.</summary>
        FirstAndReferencePlane = 0,
        /// <summary>Selection of first and construction plane.</summary>
        FirstAndConstructionPlane = 1,
        /// <summary>Selection of second and construction plane.</summary>
        SecondAndConstructionPlane = 2,
    }

    /// <summary>Enumeration for profile view directions.</summary>
    public enum ProfileView
    {
        /// <summary>Profile is viewed from its front (X is pointing to viewer).</summary>
        Front = 1,
        /// <summary>Profile is viewed from its top (Z is pointing to viewer).</summary>
        Top = 2,
        /// <summary>Profile is viewed from its rear (X is pointing to opposite direction of viewer).</summary>
        Rear = 3,
        /// <summary>Profile is viewed from its bottom (Z is pointing to opposite direction of viewer).</summary>
        Bottom = 4,
    }
}
