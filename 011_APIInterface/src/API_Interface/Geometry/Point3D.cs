using System;
using System.Collections.Generic;

namespace API_Interface.Geometry
{
    /// <summary>
    /// A point in 3D with its own X, Y and Z, and an integer mark M (PolygonPoint and ArcPoint
    /// derive from it). Not the global Point3D of 007_SylezaAPI.
    /// A point made with no coordinates is empty (all three at Double.MaxValue, as Point2D).
    /// </summary>
    public class Point3D : IEquatable<Point3D>
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
        public int M { get; set; }

        public Point3D() : this(double.MaxValue, double.MaxValue, double.MaxValue) { }

        public Point3D(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public Point3D(double x, double y, double z, int m) : this(x, y, z)
        {
            M = m;
        }

        public Point3D(Point3D point) : this(point.X, point.Y, point.Z, point.M) { }

        public bool IsEmpty()
        {
            return X == double.MaxValue || Y == double.MaxValue || Z == double.MaxValue;
        }

        public void SetXYZ(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public void GetXYZ(ref double x, ref double y, ref double z)
        {
            x = X;
            y = Y;
            z = Z;
        }

        public double GetDistance(Point3D point)
        {
            return Math.Sqrt((X - point.X) * (X - point.X) + (Y - point.Y) * (Y - point.Y) + (Z - point.Z) * (Z - point.Z));
        }

        public static Point3D Add(Point3D a, Point3D b)
        {
            return new Point3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        }

        public static Point3D Subtract(Point3D a, Point3D b)
        {
            return new Point3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        }

        /// <summary>Cross product of a and b taken as vectors from the origin.</summary>
        public static Point3D VectorProduct(Point3D a, Point3D b)
        {
            return new Point3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        }

        /// <summary>
        /// Puts this point on the line from start through end, at the given distance beyond end
        /// (a negative distance goes back towards start and past it). False when start and end
        /// coincide; the point is then left as it is.
        /// </summary>
        public bool ExtendDistance(double distance, Point3D start, Point3D end)
        {
            double length = start.GetDistance(end);
            if (length == 0.0) return false;
            double f = distance / length;
            SetXYZ(end.X + (end.X - start.X) * f, end.Y + (end.Y - start.Y) * f, end.Z + (end.Z - start.Z) * f);
            return true;
        }

        /// <summary>Angle in degrees at center between the directions to pointA and pointB (0 to 180).</summary>
        public static double AngleBetweenThreePoints(Point3D center, Point3D pointA, Point3D pointB)
        {
            Point3D a = Subtract(pointA, center);
            Point3D b = Subtract(pointB, center);
            double la = Math.Sqrt(a.X * a.X + a.Y * a.Y + a.Z * a.Z);
            double lb = Math.Sqrt(b.X * b.X + b.Y * b.Y + b.Z * b.Z);
            if (la == 0.0 || lb == 0.0) return 0.0;
            double cos = (a.X * b.X + a.Y * b.Y + a.Z * b.Z) / (la * lb);
            return Math.Acos(Math.Max(-1.0, Math.Min(1.0, cos))) * 180.0 / Math.PI;
        }

        /// <summary>Swaps this point, as it stands in points, with points[index].</summary>
        public void Swap(ref List<Point3D> points, int index)
        {
            int own = points.FindIndex(p => ReferenceEquals(p, this));
            if (own < 0 || index < 0 || index >= points.Count) return;
            points[own] = points[index];
            points[index] = this;
        }

        public static Point3D operator +(Point3D point, Vector3D vector)
        {
            return new Point3D(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z);
        }

        public bool Equals(Point3D other)
        {
            return !ReferenceEquals(other, null) && X == other.X && Y == other.Y && Z == other.Z;
        }

        public override bool Equals(object obj) { return Equals(obj as Point3D); }

        public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() << 2) ^ (Z.GetHashCode() >> 2); }

        public static bool operator ==(Point3D a, Point3D b) { return ReferenceEquals(a, b) || (!ReferenceEquals(a, null) && a.Equals(b)); }

        public static bool operator !=(Point3D a, Point3D b) { return !(a == b); }
    }
}
