using System.Collections.Generic;
using API_Interface.Geometry;
using Xunit;

namespace API_Interface.Tests
{
    public class GeometryTests
    {
        [Fact]
        public void PerpendicularOfAPointMeetsATiltedPlaneAtItsFoot()
        {
            // plane x + z = 1000 (through (1000,0,0), (1000,1000,0), (0,0,1000))
            var plane = new Plane3D(new Point3D(1000, 0, 0), new Point3D(1000, 1000, 0), new Point3D(0, 0, 1000), Plane3DType.GlobalXY);
            Assert.False(plane.IsEmpty());
            var point = new Point3D(0, 500, 0);

            Assert.True(plane.GetPerpendicularPoint(ref point));

            Assert.Equal(500.0, point.X, 6);
            Assert.Equal(500.0, point.Y, 6);
            Assert.Equal(500.0, point.Z, 6);
        }

        [Fact]
        public void TwoLinesIntersectAndParallelLinesGiveNone()
        {
            var p = Line3D.LineLineIntersection(new Point2D(0, 0), new Point2D(2, 2), new Point2D(0, 2), new Point2D(2, 0));
            Assert.Equal(1.0, p.X, 9);
            Assert.Equal(1.0, p.Y, 9);
            Assert.Null(Line3D.LineLineIntersection(new Point2D(0, 0), new Point2D(1, 0), new Point2D(0, 1), new Point2D(1, 1)));
        }

        [Fact]
        public void PolylineOffsetKeepsTheCornerOnBothOffsetEdges()
        {
            var pin = new List<Point2D> { new Point2D(0, 0), new Point2D(100, 0), new Point2D(100, 100) };

            var offset = Point2D.Parallel2Polygon2D(10, pin);

            Assert.Equal(3, offset.Count);
            // every offset point lies 10 away from its edge: the corner on both edges
            var corner = offset[1];
            Assert.Equal(10.0, System.Math.Abs(corner.Y), 6);
            Assert.Equal(10.0, System.Math.Abs(corner.X - 100), 6);
            Assert.Equal(10.0, System.Math.Abs(offset[0].Y), 6);
            Assert.Equal(10.0, System.Math.Abs(offset[2].X - 100), 6);
        }

        [Fact]
        public void PlaneKeepsItsAxisLengthsAndOrthogonalAxes()
        {
            var plane = new Plane3D(new Point3D(10, 20, 30), new Point3D(510, 20, 30), new Point3D(100, 320, 30), Plane3DType.GlobalXY);

            Assert.Equal(500.0, plane.P0().GetDistance(plane.P1()), 6);
            // Y is rebuilt perpendicular to X in the plane, keeping the input distance P0-P2
            Assert.Equal(10.0, plane.P2().X, 6);
            Assert.Equal(plane.P0().GetDistance(new Point3D(100, 320, 30)), plane.P0().GetDistance(plane.P2()), 6);
            Assert.Equal(30.0, plane.P2().Z, 6);
            Assert.True(plane.P3().Z > 30.0);
        }

        [Fact]
        public void CollinearPointsGiveAnEmptyPlane()
        {
            var plane = new Plane3D(new Point3D(0, 0, 0), new Point3D(1, 1, 1), new Point3D(2, 2, 2), Plane3DType.GlobalXY);
            Assert.True(plane.IsEmpty());
            var point = new Point3D(5, 5, 5);
            Assert.False(plane.GetPerpendicularPoint(ref point));
        }

        [Fact]
        public void PolylineOffsetOfOneEdgeEndsAtTheOffsetEdgeEnd()
        {
            var pin = new List<Point2D> { new Point2D(0, 0), new Point2D(100, 0) };

            var offset = Point2D.Parallel2Polygon2D(10, pin);

            Assert.Equal(2, offset.Count);
            Assert.Equal(100.0, offset[1].X, 6);
            Assert.Equal(10.0, offset[1].Y, 6);
        }

        [Fact]
        public void ShorterLineComparesBelowLongerLine()
        {
            var shorter = new Line3D(new Point3D(0, 0, 0), new Point3D(10, 0, 0));
            var longer = new Line3D(new Point3D(0, 0, 0), new Point3D(20, 0, 0));

            Assert.Equal(-1, shorter.CompareTo(longer));
        }

        [Fact]
        public void SingleVectorFloorNeedsNoSecondVector()
        {
            var info = new NormalizedInformation3D();
            Assert.True(info.SetVector(new Line3D(new Point3D(100, 100, 0), new Point3D(1100, 100, 0))));
            var floor = new Plane3D();

            Assert.True(info.GetNormalizedConstructionPlane(ref floor));

            Assert.Equal(new Point3D(100, 100, 0), floor.P0());
            Assert.Equal(new Point3D(1100, 100, 0), floor.P1());
            Assert.Equal(0.0, floor.P2().Z, 6);
            Assert.Equal(NormalizationType.SingleVector, info.GetNormalizationType());
        }

        [Fact]
        public void GlobalZXPlaneTakesZFromSecondPointAndXFromThird()
        {
            var plane = new Plane3D(new Point3D(100, 200, 300), new Point3D(100, 200, 1300), new Point3D(1100, 200, 300), Plane3DType.GlobalZX);
            var point = new Point3D(105, 207, 309);

            Assert.True(plane.TransformIntoLocalPlane(ref point));

            Assert.Equal(5.0, point.X, 6);
            Assert.Equal(7.0, point.Y, 6);
            Assert.Equal(9.0, point.Z, 6);
        }
    }
}
