// Stand-in for the CAD host's geometry API (Tekla.Structures.Geometry3d): points, vectors and coordinate systems, computed for real.
using System;

namespace Tekla.Structures.Geometry3d
{
    public partial class Point
    {
        public double X, Y, Z;
        public Point() { }
        public Point(double x, double y, double z) { X = x; Y = y; Z = z; }
        public Point(Point p) { X = p.X; Y = p.Y; Z = p.Z; }
        public static Point operator +(Point a, Vector b) { return new Point(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
        public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "({0:0.000}, {1:0.000}, {2:0.000})", X, Y, Z); }
    }

    public partial class Vector : Point
    {
        public Vector() { }
        public Vector(double x, double y, double z) : base(x, y, z) { }
        public Vector(Point p) : base(p) { }

        public double GetLength() { return Math.Sqrt(X * X + Y * Y + Z * Z); }

        /// <summary>Scales the vector to unit length and gives the length it had.</summary>
        public double Normalize() { return Normalize(1.0); }
        public double Normalize(double newLength)
        {
            double len = GetLength();
            if (len > 0) { X = X / len * newLength; Y = Y / len * newLength; Z = Z / len * newLength; }
            return len;
        }

        public Vector Cross(Vector v) { return new Vector(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X); }
        public static Vector Cross(Vector a, Vector b) { return a.Cross(b); }
        public double Dot(Vector v) { return X * v.X + Y * v.Y + Z * v.Z; }
        public static double Dot(Vector a, Vector b) { return a.Dot(b); }

        public static Vector operator *(Vector v, double d) { return new Vector(v.X * d, v.Y * d, v.Z * d); }
        public static Vector operator *(double d, Vector v) { return v * d; }
        public static Vector operator +(Vector a, Vector b) { return new Vector(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
        public static Vector operator -(Vector a, Vector b) { return new Vector(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
    }

    public partial class CoordinateSystem
    {
        public Point Origin = new Point();
        public Vector AxisX = new Vector(1, 0, 0);
        public Vector AxisY = new Vector(0, 1, 0);
        public CoordinateSystem() { }
        public CoordinateSystem(Point origin, Vector axisX, Vector axisY) { Origin = origin; AxisX = axisX; AxisY = axisY; }
    }

    /// <summary>Axis-aligned box (a view's restriction box).</summary>
    public partial class AABB
    {
        public Point MinPoint = new Point();
        public Point MaxPoint = new Point();
        public AABB() { }
        public AABB(Point min, Point max) { MinPoint = min; MaxPoint = max; }
    }

    public static partial class Distance
    {
        public static double PointToPoint(Point a, Point b)
        {
            double dx = a.X - b.X, dy = a.Y - b.Y, dz = a.Z - b.Z;
            return Math.Sqrt(dx * dx + dy * dy + dz * dz);
        }
    }
}
