/*
 * Polygon keeps its vertices as an ordered list of PolygonPoint, filled from the constructor's
 * arguments.
 */
using Syleza.Core.Extensions.BoundingVolumes;
using System.Collections.Generic;
using System.Linq;

namespace API_Interface.Geometry
{
    public class Polygon
    {
        #region Properties
        public List<PolygonPoint> Points { get; set; }
        #endregion
        #region Constructors

        /// <summary>
        /// create polygon from points
        /// </summary>
        /// <param name="points">points creating polygon</param>
        public Polygon(params PolygonPoint[] points)
        {
            // A new list is made here, so calling the constructor with no arguments still leaves
            // Points empty rather than null.
            this.Points = new List<PolygonPoint>();
            this.Points.AddRange(points);
        }
        #endregion

    }
}
