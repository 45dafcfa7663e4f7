using System;
using System.Linq;

namespace API_Interface.Geometry
{
    public class PolygonPoint : Point3D
    {
        #region Properties
        /// <summary>
        /// If radius is 0.0 it is Normal polygon point
        /// If radius represents radius of arc from this point
        /// Radius can be positive and negative. The side is detemined by
        /// </summary>
        public double Radius { get; set; }
        /// <summary>
        /// The side is defined by position of center point of circle who created PolygonPoint
        /// </summary>
        public bool CenterPointOnLeftSide { get; private set; }
        #endregion

        #region Constructors
        /// <summary>
        /// Radius defaults to 0.0, which marks a normal, non-arc point.
        /// </summary>
        public PolygonPoint(double x, double y, double z) : base(x, y, z) { }

        public PolygonPoint(double x, double y, double z, double radius) : this(x, y, z)
        {
            this.Radius = radius;
        }

        /// <summary>
        /// CenterPointOnLeftSide has a private setter, so only this constructor can set it.
        /// </summary>
        public PolygonPoint(double x, double y, double z, double radius, bool centerPointOnLeftSide) : this(x, y, z, radius)
        {
            this.CenterPointOnLeftSide = centerPointOnLeftSide;
        }
        #endregion

        #region


        public double Distance(PolygonPoint point2)
        {
            // This is the full 3D Euclidean distance. Example: (0,0,0) to (3,4,0) gives 5.
            double distance = Math.Sqrt(Math.Pow((X - point2.X), 2) + Math.Pow((Y - point2.Y), 2) + Math.Pow((Z - point2.Z), 2));
            return distance;
        }
        #endregion
    }
}
