using System;
using System.Collections.Generic;
using System.Linq;

namespace API_Interface.Geometry
{
    public class Circle
    {
        public Circle()
        { }
        /// <summary>
        /// Creates circle from three points
        /// </summary>
        /// <param name="pointA"></param>
        /// <param name="pointB"></param>
        /// <param name="pointC"></param>
        /// <param name="resolution"></param>
        /// <returns></returns>
        public static List<Point2D> ThreePointsCircle(Point2D pointA, Point2D pointB, Point2D pointC,int resolution)
        {

            List<Point2D> points = new List<Point2D>();

            // The centre is where the perpendicular bisectors of AB and BC cross, so A, B and C
            // must not lie on one line.
            Point2D center = CalculateCenterFor3PointsCircle(pointA, pointB, pointC);
            // Radius is taken from A only, and B and C are assumed to sit at the same distance.
            double radius = center.GetDistance(pointA);

            // Point B only fixes the centre; the arc is generated from A to C.
            points = CircleWithCenterandTwoEnds(center, pointA, pointC, radius, resolution);

            return points;
        }
        #region Calculating methods

            /// <summary>
            /// Calculates center point from three points on circle
            /// </summary>
            /// <param name="pointA"></param>
            /// <param name="pointB"></param>
            /// <param name="pointC"></param>
            /// <returns></returns>
            public static Point2D CalculateCenterFor3PointsCircle(Point2D pointA, Point2D pointB, Point2D pointC)
            {
                Point2D center = new Point2D(0.0, 0.0);
                Point2D middlePointStartToCenter = Point2D.MidPoint(pointA, pointB);
                Point2D middlePointCenterToEnd = Point2D.MidPoint(pointB, pointC);

                Point2D firstNormalPoint = new Point2D(0.0, 0.0);
                // Builds a second point on the normal at the AB midpoint, so that the midpoint and
                // this point define the bisector line.
                pointA.Perpendicular(middlePointStartToCenter, ref firstNormalPoint, 1000);

                Point2D secondNormalPoint = new Point2D(0.0, 0.0);
                pointB.Perpendicular(middlePointCenterToEnd, ref secondNormalPoint, 1000);

                // A 3D line routine is used on 2D points to intersect the two bisectors.
                center = Line3D.LineLineIntersection(middlePointStartToCenter, firstNormalPoint, middlePointCenterToEnd, secondNormalPoint);

                return center;
            }
            /// <summary>
            /// Creates points on circle from center and two ends
            /// </summary>
            /// <param name="center">Center of circle</param>
            /// <param name="pointA"></param>
            /// <param name="pointB"></param>
            /// <param name="radius"></param>
            /// <param name="resolution"></param> How many points on circle will return
            /// <returns></returns>
            public static List<Point2D> CircleWithCenterandTwoEnds(Point2D center, Point2D pointA, Point2D pointB, double radius,int resolution)
            {
                List<Point2D> points = new List<Point2D>();
                // The angle is treated as degrees, because it is converted with PI/180 below.
                double angle = Point3D.AngleBetweenThreePoints(new Point3D(center.X, center.Y, 0), new Point3D(pointA.X, pointA.Y, 0), new Point3D(pointB.X, pointB.Y, 0));
                // Example: a 90 degree arc with resolution 3 gives a 30 degree step. A resolution
                // of zero divides by zero.
                angle = angle / resolution;

                double dx1 = pointA.X - center.X;
                double dy1 = pointA.Y - center.Y;
                double angle_A = Math.Atan2(dy1, dx1);

                // The loop runs resolution + 1 times, so both end points are included.
                for (int i = 0; i <= resolution; i++)
                {
                    double temp = i * angle;
                    // The start angle and Cos/Sin are used unrounded, so points lie on the arc.
                    temp = temp * Math.PI / 180 + angle_A;
                    double _x = center.X + radius * Math.Cos(temp);
                    double _y = center.Y + radius * Math.Sin(temp);
                    points.Add(new Point2D(_x, _y));
                }
                return points;
            }

            #endregion
        }
}
