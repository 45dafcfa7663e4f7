/*
 * A mutable 2D point or vector with coordinates X and Y, an integer M, and an emptiness state. It
 * provides vector arithmetic, geometric constructions, tolerance-based equality, text formatting
 * and parsing, and offsetting of a polyline. An empty point holds Double.MaxValue in X and Y and
 * has myIsEmpty set. SetXY, SetXYM and the value constructors clear that flag. IsEmpty also clears
 * it once both coordinates have been assigned directly. Parallel and Perpendicular share their
 * arithmetic through PerpenPara, and Parallel2Polygon2D chains Parallel with
 * Line3D.LineLineIntersection.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace API_Interface.Geometry
{
    public class Point2D : IEquatable<Point2D>, IEnumerable<double>
    {
        /// <summary>
        /// Marks the point as empty; while it is true, IsEmpty re-checks the coordinates, so the
        /// flag alone is not the final answer.
        /// </summary>
        protected bool myIsEmpty;

        /// <summary>
        /// Empty state: both coordinates sit at the Double.MaxValue sentinel and M is 0.
        /// </summary>
        public Point2D()
        {
            X = Double.MaxValue;
            Y = Double.MaxValue;
            M = 0;
            myIsEmpty = true;
        }

        /// <summary>
        /// Copies the source's emptiness flag as well, so copying an empty point gives an empty
        /// point.
        /// </summary>
        public Point2D(Point2D point)
            : this()
        {
            X = point.X;
            Y = point.Y;
            M = point.M;
            myIsEmpty = point.myIsEmpty;
        }

        /// <summary>
        /// The result is always marked non-empty, whatever the source holds.
        /// </summary>
        public Point2D(Point3D point)
            : this()
        {
            X = point.X;
            Y = point.Y;
            M = point.M;
            myIsEmpty = false;
        }

        public Point2D(double x, double y)
            : this()
        {
            X = x;
            Y = y;
            M = 0;
            myIsEmpty = false;
        }
        public Point2D(double x, double y, int m)
            : this()
        {
            X = x;
            Y = y;
            M = m;
            myIsEmpty = false;
        }

        public int M { get; set; }
        public double X { get; set; }
        public double Y { get; set; }

        /// <summary>
        /// The index is unsigned, so only values above 1 reach the exception; 0 is X and 1 is Y,
        /// and M is not reachable here.
        /// </summary>
        public double this[uint index]
        {
            get
            {
                switch (index)
                {
                    case 0:
                        return X;
                    case 1:
                        return Y;
                    default:
                        throw new IndexOutOfRangeException("The index must be between 0 and 1.");
                }
            }
            set
            {
                switch (index)
                {
                    case 0:
                        X = value;
                        break;
                    case 1:
                        Y = value;
                        break;
                    default:
                        throw new IndexOutOfRangeException("The index must be between 0 and 1.");
                }
            }
        }
        public void SetXY(double x, double y)
        {
            X = x;
            Y = y;
            myIsEmpty = false;
        }

        /// <summary>
        /// Exchanges X, Y and M between this and pnt in place; tmp keeps pnt's old values because
        /// pnt is overwritten first.
        /// </summary>
        public void Swap(ref Point2D pnt)
        {
            Point2D tmp = new Point2D() { X = pnt.X, Y = pnt.Y, M = pnt.M };
            Point2D p0 = this;
            pnt.X = p0.X;
            pnt.Y = p0.Y;
            pnt.M = p0.M;
            p0.X = tmp.X;
            p0.Y = tmp.Y;
            p0.M = tmp.M;
        }

        public void SetXYM(double x, double y, int m)
        {
            X = x;
            Y = y;
            M = m;
            myIsEmpty = false;
        }

        /// <summary>
        /// When empty, x and y are left untouched and false is returned.
        /// </summary>
        public bool GetXY(ref double x, ref double y)
        {
            if (IsEmpty())
                return false;

            x = X;
            y = Y;
            return true;
        }

        /// <summary>
        /// Returns null rather than an array when the point is empty.
        /// </summary>
        public double[] GetXY()
        {
            double[] zero = new double[2];
            if (IsEmpty())
                return null;
            zero[0] = X;
            zero[1] = Y;
            return zero;
        }

        public bool GetXYM(ref double x, ref double y, ref int m)
        {
            if (IsEmpty())
                return false;

            x = X;
            y = Y;
            m = M;
            return true;
        }

        /// <summary>
        /// Once the flag is false it stays false. While it is true, it clears when both coordinates
        /// drop below MaxValue: after new Point2D() then X = 1, the point is still empty; after
        /// also setting Y = 2, it is not.
        /// </summary>
        public virtual bool IsEmpty()
        {
            if (myIsEmpty)
            {
                if (X < Double.MaxValue && Y < Double.MaxValue)
                    myIsEmpty = false;
                else
                    myIsEmpty = true;
            }

            return myIsEmpty;
        }

        /// <summary>
        /// Length of the point taken as a vector from the origin.
        /// </summary>
        public virtual double VectorLength()
        {
            return Math.Sqrt((X * X) + (Y * Y));
        }

        /// <summary>
        /// Only X and Y change; M and the emptiness flag are left as they are.
        /// </summary>
        public void Add(Point2D point)
        {
            X += point.X;
            Y += point.Y;
        }

        public void Subtract(Point2D point)
        {
            X -= point.X;
            Y -= point.Y;
        }

        /// <summary>
        /// Returns radians from the acos of dot product over product of lengths: (1,0) and (0,1)
        /// give acos(0) = π/2. A zero-length vector gives 0/0, so the result is NaN.
        /// </summary>
        public static double AngleBetween(Point2D pointA, Point2D pointB)
        {
            double val = (pointA.X * pointB.X) + (pointA.Y * pointB.Y);
            double val2 = pointA.VectorLength();
            double val3 = pointB.VectorLength();
            return Math.Acos(val / (val2 * val3));
        }

        /// <summary>
        /// zmul is the 2D cross product of the two direction vectors; xmul and ymul stay 0. The
        /// vectors count as parallel when the squared cross product is below 0.01, an absolute
        /// threshold: (1,0) and (2,0.04) give 0.04² = 0.0016, so true.
        /// </summary>
        public static bool AreCollinearVectors(Point2D pointa1, Point2D pointa2, Point2D pointb1, Point2D pointb2)
        {
            double X1 = pointa2.X - pointa1.X;
            double Y1 = pointa2.Y - pointa1.Y;
            double X2 = pointb2.X - pointb1.X;
            double Y2 = pointb2.Y - pointb1.Y;
            double xmul = 0;
            double ymul = 0;
            double zmul = (X1 * Y2) - (Y1 * X2);
            if ((xmul * xmul) + (ymul * ymul) + (zmul * zmul) < 0.01)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Moves this point onto the line from point1 through point2, distance beyond point2. With
        /// (0,0), (3,4) and distance 5: len is 5, ratio is 2, result (6,8). It returns false and
        /// leaves the point unchanged when the points are closer than 1e-6.
        /// </summary>
        public bool ExtendDistance(double distance, Point2D point1, Point2D point2)
        {
            double dx = point2.X - point1.X;
            double dy = point2.Y - point1.Y;
            double len = Math.Sqrt((dx * dx) + (dy * dy));
            double dbleSmall = 0.000001;

            if (len < dbleSmall)
                return false;
            else
            {
                double ratio = 1 + (distance / len);
                SetXY(point1.X + (ratio * dx), point1.Y + (ratio * dy));
                return true;
            }
        }

        public double GetDistance(Point2D point)
        {
            double x = point.X - X;
            double y = point.Y - Y;
            return Math.Sqrt((x * x) + (y * y));
        }

        /// <summary>
        /// res must already be an object; only its X and Y are written.
        /// </summary>
        public void GetNegativeVector(ref Point2D res)
        {
            res.X = X * -1;
            res.Y = Y * -1;
        }

        /// <summary>
        /// res is left unchanged when the length is 0.
        /// </summary>
        public bool GetUnitVector(ref Point2D res)
        {
            double mag = VectorLength();
            if (mag > 0)
            {
                res.X = X / mag;
                res.Y = Y / mag;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Replaces this point with the foot of the perpendicular dropped from point1 onto the line
        /// through this point and point2. It returns false first if those two are within 0.01 on
        /// both axes.
        /// </summary>
        public bool Lot(Point2D point1, Point2D point2)
        {
            double x1 = point1.X;
            double y1 = point1.Y;
            double x2 = point2.X;
            double y2 = point2.Y;

            double x3 = X;
            double y3 = Y;

            double xlength = x2 - x3;
            double ylength = y2 - y3;

            double epsilon = 0.01;

            if ((Math.Abs(xlength) < epsilon) && (Math.Abs(ylength) < epsilon))
                return false;

            // u is the projection parameter of point1 relative to point2 along the direction. With
            // this (0,0), point2 (10,0) and point1 (3,5): u = -70/100 = -0.7, so the result is
            // (3,0).
            double u = ((x1 * xlength) - (x2 * xlength) + (y1 * ylength) - (y2 * ylength)) / ((xlength * xlength) + (ylength * ylength));

            SetXY(x2 + (u * xlength), y2 + (u * ylength));
            return true;
        }

        public void MultiplyBy(double value, ref Point2D res)
        {
            res.X = X * value;
            res.Y = Y * value;
        }

        /// <summary>
        /// Exact comparison of X and Y only; unlike ==, it ignores M and uses no tolerance.
        /// </summary>
        public bool PointsEqual(Point2D point)
        {
            return ((X == point.X) && (Y == point.Y));
        }

        /// <summary>
        /// Shifts both ends of the segment from this point to point2 by distance along the normal
        /// (-dy, dx)/length. xy[0..1] is the shifted start and xy[2..3] the shifted end. For
        /// (0,0)→(4,0) with distance 2, that gives (0,2) and (4,2). It returns false, leaving xy
        /// unwritten, when the segment is at most 0.001 long.
        /// </summary>
        private bool PerpenPara(Point2D point2, double[] xy, double distance)
        {
            double doubleSmall = 0.001;
            double xlength = point2.X - X;
            double ylength = point2.Y - Y;
            double linelength = Math.Sqrt((xlength * xlength) + (ylength * ylength));

            if (linelength <= doubleSmall)
                return false;

            xy[2] = xlength - ((distance * ylength) / linelength) + X;
            xy[3] = ylength + ((distance * xlength) / linelength) + Y;

            xy[0] = xy[2] - xlength;
            xy[1] = xy[3] - ylength;

            return true;
        }

        /// <summary>
        /// result1 is the offset of this point and result2 the offset of point2; both are left
        /// unchanged on false.
        /// </summary>
        public bool Parallel(Point2D point2, ref Point2D result1, ref Point2D result2, double distance)
        {
            double[] xy = new double[4];
            if (!PerpenPara(point2, xy, distance))
                return false;

            result1.X = xy[0];
            result1.Y = xy[1];
            result2.X = xy[2];
            result2.Y = xy[3];
            return true;
        }

        /// <summary>
        /// Gives only the offset point at the point2 end, which is distance away from point2 and
        /// perpendicular to the segment.
        /// </summary>
        public bool Perpendicular(Point2D point2, ref Point2D result, double distance)
        {
            double[] xy = new double[4];
            if (!PerpenPara(point2, xy, distance))
                return false;

            result.X = xy[2];
            result.Y = xy[3];

            return true;
        }

        /// <summary>
        /// Does not use this instance; it returns the vector from point1 to point2, which is the
        /// reverse order of operator -.
        /// </summary>
        public Point2D Subtract(Point2D point1, Point2D point2)
        {
            Point2D diff = new Point2D();
            diff.SetXY((point2.X - point1.X), (point2.Y - point1.Y));
            return diff;
        }

        /// <summary>
        /// Yields X then Y through the indexer; M is not included.
        /// </summary>
        public IEnumerator<double> GetEnumerator()
        {
            for (var i = 0u; i < 2; i++)
                yield return this[i];
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            for (var i = 0u; i < 2; i++)
                yield return this[i];
        }

        /// <summary>
        /// Delegates to ==, so equality uses its 1e-6 tolerance and an exact M match.
        /// </summary>
        public override bool Equals(object obj)
        {
            return obj is Point2D && this == (Point2D)obj;
        }

        public bool Equals(Point2D other)
        {
            return this == other;
        }

        /// <summary>
        /// Strict comparison, so a tolerance of 0 never matches; M is ignored.
        /// </summary>
        public bool Equals(Point2D other, double tolerance)
        {
            if (tolerance < 0)
            {
                throw new ArgumentException("epsilon < 0");
            }

            return Math.Abs(other.X - X) < tolerance
                && Math.Abs(other.Y - Y) < tolerance;
        }

        /// <summary>
        /// Both operators return a new point with M = 0.
        /// </summary>
        public static Point2D operator -(Point2D left, Point2D right)
        {
            return new Point2D(left.X - right.X, left.Y - right.Y);
        }

        public static Point2D operator +(Point2D left, Point2D right)
        {
            return new Point2D(left.X + right.X, left.Y + right.Y);
        }

        /// <summary>
        /// The reference check handles two nulls as equal. Otherwise X and Y must each differ by
        /// less than 1e-6 and M must match exactly; emptiness is not compared.
        /// </summary>
        public static bool operator ==(Point2D left, Point2D right)
        {
            if (ReferenceEquals(left, right))
                return true;
            if (left is null || right is null)
                return false;
            double doubleSmall = 0.000001;
            bool equal = false;
            if ((Math.Abs(left.X - right.X) < doubleSmall) && (Math.Abs(left.Y - right.Y) < doubleSmall) &&
                (left.M == right.M))
                equal = true;
            return equal;
        }

        public static bool operator !=(Point2D left, Point2D right)
        {
            return !(left == right);
        }

        /// <summary>
        /// Arithmetic mean of the coordinates with M = 0; LINQ Average throws
        /// InvalidOperationException on an empty array.
        /// </summary>
        public static Point2D Centroid(params Point2D[] points)
        {
            return new Point2D(
                points.Average((Point2D point) => point.X),
                points.Average((Point2D point) => point.Y)
                );
        }

        public static Point2D CentralPoint(Point2D point1, Point2D point2)
        {
            return Centroid(point1, point2);
        }

        /// <summary>
        /// Gives the same coordinates as CentralPoint, but computes them directly without LINQ.
        /// </summary>
        public static Point2D MidPoint(Point2D point1, Point2D point2)
        {
            Point2D midpoint = new Point2D();
            midpoint.SetXY((point1.X + point2.X) * 0.5, (point1.Y + point2.Y) * 0.5);
            return midpoint;
        }

        public override string ToString()
        {
            return ToString(null, CultureInfo.InvariantCulture);
        }

        public string ToString(IFormatProvider provider)
        {
            return ToString(null, provider);
        }

        public string ToString(string format, IFormatProvider formatProvider)
        {
            NumberFormatInfo numberFormatInfo = formatProvider != null ? NumberFormatInfo.GetInstance(formatProvider) : CultureInfo.InvariantCulture.NumberFormat;
            string sepChar = (numberFormatInfo.NumberDecimalSeparator == "," ? ";" : ",");
            return "(" + X.ToString(format, numberFormatInfo) + sepChar + "\u00A0" + Y.ToString(format, numberFormatInfo) + ")";
        }

        /// <summary>
        /// Expects exactly two parts split on ';' and returns null otherwise. Commas in each part
        /// become dots, and each part is then parsed with the invariant culture.
        /// </summary>
        public static Point2D Parse(string pointDefinition)
        {
            var values = pointDefinition.Split(';');
            if (values.Length != 2)
                return null;
            double x = Double.Parse(values[0].Replace(',', '.'), CultureInfo.InvariantCulture);
            double y = Double.Parse(values[1].Replace(',', '.'), CultureInfo.InvariantCulture);
            return new Point2D(x, y);
        }

        /// <summary>
        /// Uses only M, because X and Y compare within a tolerance and cannot be hashed consistently.
        /// </summary>
        public override int GetHashCode()
        {
            var hashCode = 1750285931;
            // Points that are equal under == share M, so they also share this hash.
            hashCode = hashCode * -1521134295 + M.GetHashCode();
            return hashCode;
        }

        /// <summary>
        /// Offsets a polyline by distance and returns one vertex per input vertex. It needs at
        /// least two points. The ends come from the first and last offset segments, and each
        /// interior vertex joins the offset lines of its two adjacent segments. The return values
        /// of Parallel are ignored, so for a degenerate segment the scratch points keep their
        /// previous values.
        /// </summary>
        public static List<Point2D> Parallel2Polygon2D(double distance, List<Point2D> pin)
        {
            var polyoffset = new List<Point2D>();
            Point2D point1 = new Point2D();
            Point2D point2 = new Point2D();
            Point2D point3 = new Point2D();
            Point2D point4 = new Point2D();

            pin[0].Parallel(pin[1], ref point1, ref point2, distance);
            polyoffset.Add(new Point2D(point1));
            for (var i = 0; i < pin.Count() - 2; i++)
            {
                pin[i].Parallel(pin[i + 1], ref point1, ref point2, distance);
                pin[i + 1].Parallel(pin[i + 2], ref point3, ref point4, distance);
                // The two offset lines run through point1–point2 and point3–point4. When the call
                // returns null, the midpoint between the end of the first offset segment and the
                // start of the next is used instead.
                var bisectPoint = Line3D.LineLineIntersection(point1, point2, point3, point4);
                if (bisectPoint is null)
                {
                    bisectPoint = new Point2D((point2.X + point3.X) / 2, (point2.Y + point3.Y) / 2);
                }
                polyoffset.Add(bisectPoint);
            }
            // point3 and point4 are reused for the last segment; point4 is its offset end, copied
            // so later changes cannot affect the output.
            pin[pin.Count() - 2].Parallel(pin[pin.Count() - 1], ref point3, ref point4, distance);
            polyoffset.Add(new Point2D(point4));
            return polyoffset;
        }
    }
}
