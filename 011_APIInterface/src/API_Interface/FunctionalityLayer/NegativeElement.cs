/*
 * A cut-out region: a plane, a thickness, and a 2D contour in that plane. Both constructors start
 * with an empty contour list for the caller to fill.
 */
using System.Collections.Generic;
using API_Interface.Geometry;

namespace API_Interface.FunctionalityLayer
{
    public class NegativeElement
    {
        public double Thickness;
        public Plane3D Plane;
        public List<Point2D> ContourPoints;

        public NegativeElement()
        {
            Thickness = 0;
            Plane = new Plane3D();
            ContourPoints = new List<Point2D>();
        }
        public NegativeElement(Plane3D plane, double thickness)
        {
            Thickness = thickness;
            Plane = plane;
            ContourPoints = new List<Point2D>();
        }
    }

    


}
