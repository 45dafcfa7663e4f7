using API_Interface.Geometry;
using System.Collections.Generic;
using System.Linq;

namespace Syleza.Api.CreationService
{
    /// <summary>
    /// Interface for the class containing the geometric functions
    /// </summary>
    public interface IProfileCreation
    {
        /// <summary>
        /// Return the list of points in order that creates a path from point 1 to path 2 anticlockwise
        /// </summary>
        List<Point3D> GetCurvePath(Point3D pnt1, Point3D pnt2, Point3D pnt3, double dRadius, bool isAntiClockWise, int resolution);

        /// <summary>
        /// Return the list of points in order that creates a path from point 1 to path 2 anticlockwise
        /// </summary>
        List<Point3D> GetCurvePath(Point3D pnt1, Point3D pnt2, Point3D pnt3, int type, double dRadius1, double dRadius2, bool isAntiClockWise);

        /// <summary>
        /// Returns the extrusion path of points for a fillet with the given radius, defined by the
        /// three points.
        /// </summary>
        List<Point3D> GetExtrusionPathForFilletCurves(Point3D point1, Point3D point2, Point3D point3, double radius);

        /// <summary>
        /// Returns points of three planes (two axis for each plane) which are perpendiculr to normal axis.
        /// Returns true if operation has successfully completed. Otherwise false.
        /// </summary>
        /// <param name="nrmPkt1">First point located at 0,0,0 of Plane 1.</param>
        /// <param name="nrmPkt2">Second point located at 1,0,0 of Plane 1.</param>
        /// <param name="ebe1">First point on Plane 2.</param>
        /// <param name="ebe2">Second point on Plane 2.</param>
        /// <param name="ebe3">First point on Plane 3.</param>
        /// <returns>Returns true if operation has successfully completed.
        /// Otherwise false.</returns>
        bool GetPlanePerpendicularToNormal(Point3D nrmPkt1, Point3D nrmPkt2, ref Point3D ebe1, ref Point3D ebe2, ref Point3D ebe3);

    }
}
