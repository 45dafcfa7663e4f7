/*
 * Represents a directed 3D line from Start to End, tagged with an LTYPE that says which ends are
 * bounded, and offers length and angle measurements plus equality, ordering and text formatting.
 * Angles come from the End-minus-Start vector. angle3D briefly swings End into the XZ plane
 * through setAngle2D and then puts it back. setAngle3D chains angle2D and setAngle2D the same way,
 * so the angle setters move End and leave Start where it is. Equality and hashing use Start, End
 * and LType together, while ordering looks only at length and Start.Y.
 */
using System;
using System.Collections.Generic;

namespace API_Interface.Geometry
{
    [Serializable]
    public class Line3D : IComparable, IComparable<Line3D>, IEquatable<Line3D>, IFormattable
    {
        /// <summary>
        /// Tags which ends of the line are bounded; the Is* helpers below test these values, and
        /// IsSemiInfinite accepts either semi value.
        /// </summary>
        public enum LTYPE
        {
            infinite = 0,
            semiWithStart = 1,
            semiWithEnd = 2,
            finite = 3,
        }

        public Point3D Start { get; set; }
        public Point3D End { get; set; }
        public LTYPE LType { get; set; }

        /// <summary>
        /// Set true only by the parameterless constructor; IsEmpty may later clear it but never
        /// sets it back.
        /// </summary>
        private bool m_empty { get; set; }

        public Line3D()
        {
            Start = new Point3D();
            End = new Point3D();
            LType = LTYPE.infinite;
            m_empty = true;
        }

        public Line3D(Point3D point1, Point3D point2, LTYPE _ltype = LTYPE.infinite)
        {
            Start = new Point3D(point1);
            End = new Point3D(point2);
            LType = _ltype;
            m_empty = false;
        }

        public Line3D(Line3D line)
        {
            Start = new Point3D(line.Start);
            End = new Point3D(line.End);
            LType = line.LType;
            // Always marks the copy non-empty, whatever the source's empty state was.
            m_empty = false;
        }

        public LTYPE LineType() => LType;

        /// <summary>
        /// Projects onto the XY plane by ignoring Z; setAngle2D uses this as the radius it keeps.
        /// </summary>
        public double length2D()
        {
            double dx = End.X - Start.X;
            double dy = End.Y - Start.Y;
            return Math.Sqrt(dx * dx + dy * dy);
        }

        public double length3D()
        {
            double dx = End.X - Start.X;
            double dy = End.Y - Start.Y;
            double dz = End.Z - Start.Z;
            return Math.Sqrt(dx * dx + dy * dy + dz * dz);
        }

        /// <summary>
        /// Y is negated before Atan2, so angles grow clockwise in a Y-down frame; the result lies
        /// in [0, 360). Example: dx = 1, dy = 1 gives Atan2(-1, 1) = -45, returned as 315.
        /// </summary>
        public double angle2D()
        {
            double dx = End.X - Start.X;
            double dy = End.Y - Start.Y;
            double angle = Math.Atan2(-dy, dx) * 180.0 / Math.PI;
            double returnVal = angle < 0.0 ? angle + 360.0 : angle;

            if (Math.Abs(angle - 360.0) * 1E+12 <= Math.Min(Math.Abs(returnVal), 360.0))
                return 0.0;

            return returnVal;
        }

        public double angle3D()
        {
            // End is changed by setAngle2D(0.0) below and restored from this snapshot afterwards,
            // so the caller sees no net change.
            Point3D endTemp = new Point3D(End);
            setAngle2D(0.0);

            // After the rotation End.Y equals Start.Y and dx is the XY length, so this is the
            // elevation angle of the line, with Z negated like Y in angle2D.
            double dx = End.X - Start.X;
            double dz = End.Z - Start.Z;
            double angle = Math.Atan2(-dz, dx) * 180.0 / Math.PI;
            End.SetXYZ(endTemp.X, endTemp.Y, endTemp.Z);

            double returnVal = angle < 0.0 ? angle + 360.0 : angle;

            if (Math.Abs(angle - 360.0) * 1E+12 <= Math.Min(Math.Abs(returnVal), 360.0))
                return 0.0;

            return returnVal;
        }

        /// <summary>
        /// Keeps the XY length and Start and rewrites End.X and End.Y; unlike angle2D it uses +sin,
        /// so setAngle2D(a) followed by angle2D() gives 360 - a for nonzero a.
        /// </summary>
        public void setAngle2D(double angle)
        {
            double radians = angle * Math.PI / 180.0;
            double length = length2D();
            double x = Math.Cos(radians) * length;
            double y = Math.Sin(radians) * length;
            End.X = Start.X + x;
            End.Y = Start.Y + y;
        }

        /// <summary>
        /// Turns the line to heading 0 in XY, lays the full 3D length out in the XZ plane at the
        /// requested elevation, then turns it back. The final call passes the negated heading
        /// because angle2D and setAngle2D measure Y in opposite senses.
        /// </summary>
        public void setAngle3D(double angle)
        {
            double angle2D_val = this.angle2D();
            setAngle2D(0.0);

            double radians = angle * Math.PI / 180.0;
            double length = length3D();
            double x = Math.Cos(radians) * length;
            double z = -Math.Sin(radians) * length;
            End.X = Start.X + x;
            End.Z = Start.Z + z;
            setAngle2D(-angle2D_val);
        }

        /// <summary>
        /// Treats both point pairs as infinite lines in A*x + B*y = C form and solves them with
        /// Cramer's rule. Example: A(0,0), B(2,2), C(0,2), D(2,0) gives det = -8 and the point (1,
        /// 1). It returns null when |det| &lt; 0.0001, which happens for parallel or nearly
        /// parallel lines.
        /// </summary>
        public static Point2D LineLineIntersection(Point2D pointA, Point2D pointB, Point2D pointC, Point2D pointD)
        {
            double A1 = pointB.Y - pointA.Y;
            double B1 = pointA.X - pointB.X;
            double C1 = A1 * pointA.X + B1 * pointA.Y;

            double A2 = pointD.Y - pointC.Y;
            double B2 = pointC.X - pointD.X;
            double C2 = A2 * pointC.X + B2 * pointC.Y;

            double det = A1 * B2 - A2 * B1;
            if (Math.Abs(det) < 0.0001)
            {
                return null;
            }
            else
            {
                double x = (B2 * C1 - B1 * C2) / det;
                double y = (A1 * C2 - A2 * C1) / det;
                return new Point2D(x, y);
            }
        }

        public override bool Equals(object obj)
        {
            Line3D line = obj as Line3D;
            // Hands off to the typed Equals, so any object that is not a Line3D compares unequal.
            return (object)line != null ? line.Equals(this) : false;
        }

        public bool Equals(Line3D other)
        {
            if ((object)other == null)
                return false;
            return Start.Equals(other.Start) && End.Equals(other.End) && LType.Equals(other.LType);
        }

        public override int GetHashCode()
        {
            int hashCode = -1916021284;
            hashCode = hashCode * -1521134295 + EqualityComparer<Point3D>.Default.GetHashCode(Start);
            hashCode = hashCode * -1521134295 + EqualityComparer<Point3D>.Default.GetHashCode(End);
            hashCode = hashCode * -1521134295 + LType.GetHashCode();
            return hashCode;
        }

        public int CompareTo(object obj)
        {
            if (obj == null)
                throw new ArgumentNullException("obj");
            Line3D line = obj as Line3D;
            if ((object)line == null)
                throw new ArgumentException(string.Format("Invalid type: '{0}'", (object)obj.GetType()), "obj");
            return CompareTo(line);
        }

        /// <summary>
        /// Lines are ordered by 3D length. Equal lengths fall through to Start.Y, which gives 1
        /// when this start is higher and 0 otherwise.
        /// </summary>
        public int CompareTo(Line3D other)
        {
            if (other == (Line3D)null)
                throw new ArgumentNullException("other");
            if (length3D() < other.length3D())
                return -1;
            if (length3D() > other.length3D())
                return 1;
            if (length3D() < other.length3D())
                return -1;
            return Start.Y > other.Start.Y ? 1 : 0;
        }

        public bool IsFinite() => LType == LTYPE.finite;

        public bool IsInfinite() => LType == LTYPE.infinite;

        public bool IsSemiInfinite() => LType == LTYPE.semiWithEnd || LType == LTYPE.semiWithStart;

        public bool IsSemiWithStart() => LType == LTYPE.semiWithStart;

        public bool IsSemiWithEnd() => LType == LTYPE.semiWithEnd;

        public static bool operator ==(Line3D left, Line3D right)
        {
            // The casts to object stop these operators from calling themselves; a null left side
            // is equal only to a null right side.
            return (object)left == null ? (object)right == null : left.Equals(right);
        }

        public static bool operator !=(Line3D left, Line3D right)
        {
            return (object)left == null ? (object)right != null : !left.Equals(right);
        }

        public override string ToString()
        {
            return string.Format("Start: {0}, End: {1}", (object)Start, (object)End);
        }

        public string ToString(IFormatProvider formatProvider)
        {
            return ToString((string)null, formatProvider);
        }

        /// <summary>
        /// Uses ";" between values when the culture's decimal separator is a comma so the numbers
        /// stay readable, and invariant formatting when no provider is given. Only Start's three
        /// coordinates are written.
        /// </summary>
        public string ToString(string format, IFormatProvider formatProvider)
        {
            System.Globalization.NumberFormatInfo nfi = formatProvider != null
                ? System.Globalization.NumberFormatInfo.GetInstance(formatProvider)
                : System.Globalization.CultureInfo.InvariantCulture.NumberFormat;
            string str = nfi.NumberDecimalSeparator == "," ? ";" : ",";
            return string.Format("({1}{0} {2}{0} {3})", new object[]
            {
                (object)str,
                (object)Start.X.ToString(format, (IFormatProvider)nfi),
                (object)Start.Y.ToString(format, (IFormatProvider)nfi),
                (object)Start.Z.ToString(format, (IFormatProvider)nfi)
            });
        }

        public bool IsEmpty()
        {
            if (m_empty)
            {
                // A double is greater than double.MaxValue only when it is positive infinity, so
                // the flag stays true only if all six coordinates are positive infinity.
                if (Start.X > double.MaxValue && Start.Y > double.MaxValue && Start.Z > double.MaxValue &&
                    End.X > double.MaxValue && End.Y > double.MaxValue && End.Z > double.MaxValue)
                    m_empty = true;
                else
                    m_empty = false;
            }
            return m_empty;
        }
    }
}
