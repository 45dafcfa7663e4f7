/*
 * Represents a plane in 3D space as a frame of an origin and three axis end points built from
 * three input points, and converts points between global coordinates and that frame. Constructors
 * and setters store the input in myPoints and clear the calculated flag. CalculateMatrix then
 * derives the four axis points in myAxis for the chosen Plane3DType, along with matching 3x4
 * global and local matrices. Most queries, and every Point3D transform, return false or an empty
 * result until that flag is set. Moves and rotations work on the axis points in local coordinates
 * and write them back through the old global matrix. SyncMyPointsWithMyAxis then rebuilds
 * everything from the new axis points.
 */
using System;
using System.Collections.Generic;

namespace API_Interface.Geometry
{
    /// <summary>
    /// myAxis holds four points once CalculateMatrix has run: origin, X-axis end, Y-axis end and
    /// Z-axis end, and GetPlane and GetCoordinateSystem read them in that order. myPoints keeps the
    /// raw input, so the two arrays differ until a calculation copies a result into myAxis.
    /// </summary>
    public class Plane3D
    {
        // private attributes 

        private Point3D[] myAxis;           // P0, P1, P2, P3
        /// <summary>
        /// Row-major 3x4 matrix that maps local coordinates to global ones. Elements 0-2, 4-6 and
        /// 8-10 are the rotation rows, and 3, 7 and 11 the translation. It is all zero after
        /// construction until a calculation or copy fills it, and it keeps its old values while the
        /// flag is false.
        /// </summary>
        private double[] myGlobalMatrix;
        /// <summary>
        /// Same layout as myGlobalMatrix but maps global coordinates into the plane's frame, where
        /// P0 lands at the origin, P1 on the +X axis and P2 in the XY plane.
        /// </summary>
        private double[] myLocalMatrix;
        /// <summary>
        /// Raw input in global coordinates; for Placement types the second and third entries are
        /// read as direction vectors relative to the first.
        /// </summary>
        private Point3D[] myPoints;           // P0, P1, P2
        /// <summary>
        /// True only after CalculateMatrix succeeds; every setter clears it, and it gates almost
        /// every public query and transform. While it is false, CalculateMatrix does its work
        /// instead of returning early.
        /// </summary>
        private bool myMatrixCalculated;

        /// <summary>
        /// Compares element by element over the length of left, so right must be at least as long;
        /// an empty left gives true.
        /// </summary>
        private static bool IsArrayEquals(Point3D[] left, Point3D[] right)
        {
            for (var i = 0; i < left.Length; i++)
                if (left[i] != right[i]) return false;
            return true;
        }

        /// <summary>
        /// Exact comparison of doubles with no tolerance, over the length of left.
        /// </summary>
        private static bool IsArrayEquals(double[] left, double[] right)
        {
            for (var i = 0; i < left.Length; i++)
                if (left[i] != right[i]) return false;
            return true;
        }

        /// <summary>
        /// constructor
        /// </summary>
        public Plane3D()
        {
            // Each array gets its own Point3D instances here, because CopyTo, the setters and
            // CalculateMatrix write into the existing objects field by field.
            myPoints = new Point3D[3];
            for (var i = 0U; i < 3; i++) myPoints[i] = new Point3D();
            myAxis = new Point3D[4];
            for (var i = 0U; i < 4; i++) myAxis[i] = new Point3D();
            myGlobalMatrix = new double[12];
            for (var i = 0U; i < 12; i++) myGlobalMatrix[i] = 0.0;
            myLocalMatrix = new double[12];
            for (var i = 0U; i < 12; i++) myLocalMatrix[i] = 0.0;
            myPoints[0].SetXYZ(0.0, 0.0, 0.0);
            myPoints[1].SetXYZ(0.0, 0.0, 0.0);
            myPoints[2].SetXYZ(0.0, 0.0, 0.0);
            // A new plane starts uncalculated, so queries return false or empty results until
            // CalculateMatrix succeeds.
            myMatrixCalculated = false;
        }

        /// <summary>
        /// constructor taking a plane as parameter
        /// </summary>
        public Plane3D(Plane3D sourceToCopy)
            : this()
        {
            // Runs after this() so that the target arrays already exist; CopyTo fills them value
            // by value, including the flag and both matrices.
            sourceToCopy.CopyTo(this);
        }

        /// <summary>
        /// Only stores the points; the plane stays uncalculated until CalculateMatrix is called
        /// with a type.
        /// </summary>
        public Plane3D(Point3D point1, Point3D point2, Point3D point3)
            : this()
        {
            SetAxisPoint1(point1);
            SetAxisPoint2(point2);
            SetAxisPoint3(point3);
        }

        /// <summary>
        /// The result of CalculateMatrix is not passed on, so a degenerate point set leaves the
        /// plane uncalculated, which IsEmpty then reports.
        /// </summary>
        public Plane3D(Point3D point1, Point3D point2, Point3D point3, Plane3DType type)
            : this()
        {
            SetAxisPoint1(point1);
            SetAxisPoint2(point2);
            SetAxisPoint3(point3);
            CalculateMatrix(type);
        }

        public Plane3D(double x1, double y1, double z1, double x2, double y2, double z2, double x3, double y3, double z3)
            : this()
        {
            myPoints[0].X = x1;
            myPoints[0].Y = y1;
            myPoints[0].Z = z1;
            myPoints[1].X = x2;
            myPoints[1].Y = y2;
            myPoints[1].Z = z2;
            myPoints[2].X = x3;
            myPoints[2].Y = y3;
            myPoints[2].Z = z3;
        }

        public Plane3D(double x1, double y1, double z1, double x2, double y2, double z2, double x3, double y3, double z3, Plane3DType type)
            : this()
        {
            myPoints[0].X = x1;
            myPoints[0].Y = y1;
            myPoints[0].Z = z1;
            myPoints[1].X = x2;
            myPoints[1].Y = y2;
            myPoints[1].Z = z2;
            myPoints[2].X = x3;
            myPoints[2].Y = y3;
            myPoints[2].Z = z3;
            CalculateMatrix(type);
        }

        public Plane3D Copy()
        {
            return new Plane3D(this);
        }

        /// <summary>
        /// Writes into the target's existing point objects rather than replacing them. It covers
        /// all three input points, all four axis points, both matrices and the flag.
        /// </summary>
        public void CopyTo(Plane3D target)
        {
            for (var i = 0; i < 3; i++)
            {
                target.myPoints[i].X = myPoints[i].X;
                target.myPoints[i].Y = myPoints[i].Y;
                target.myPoints[i].Z = myPoints[i].Z;
                target.myAxis[i].X = myAxis[i].X;
                target.myAxis[i].Y = myAxis[i].Y;
                target.myAxis[i].Z = myAxis[i].Z;
            }
            target.myAxis[3].X = myAxis[3].X;
            target.myAxis[3].Y = myAxis[3].Y;
            target.myAxis[3].Z = myAxis[3].Z;

            for (var i = 0; i < 12; i++)
            {
                target.myGlobalMatrix[i] = myGlobalMatrix[i];
                target.myLocalMatrix[i] = myLocalMatrix[i];
            }

            target.myMatrixCalculated = myMatrixCalculated;
        }

        /// <summary>
        /// Swaps the complete state of two planes. The copy of plane must be taken first, because
        /// the next line overwrites plane with this plane's state.
        /// </summary>
        public void ExchangePlane3D(Plane3D plane)
        {
            var tmpCoords = new Plane3D(plane);
            this.CopyTo(plane);
            tmpCoords.CopyTo(this);
        }

        /// <summary>
        /// Returns the raw input points scaled by factor, whether or not the plane has been
        /// calculated; for Placement input the second and third values are directions, not
        /// positions.
        /// </summary>
        [Obsolete("GetPlanePoints will soon be deprecated. Use GetPlane instead.")]
        public void GetPlanePoints(ref Point3D point1, ref Point3D point2, ref Point3D point3, double factor = 1.0)
        {
            point1.SetXYZ(myPoints[0].X * factor, myPoints[0].Y * factor, myPoints[0].Z * factor);
            point2.SetXYZ(myPoints[1].X * factor, myPoints[1].Y * factor, myPoints[1].Z * factor);
            point3.SetXYZ(myPoints[2].X * factor, myPoints[2].Y * factor, myPoints[2].Z * factor);
        }

        /// <summary>
        /// Returns false and leaves the outputs alone when uncalculated. Global types yield
        /// absolute axis points, and ZX types give the Z point before the X point. A type that
        /// matches no case returns true with the outputs untouched.
        /// </summary>
        public bool GetPlane(Plane3DType type, ref Point3D point1, ref Point3D point2, ref Point3D point3, double factor = 1)
        {
            if (!myMatrixCalculated)
                return false;
            switch (type)
            {
                case Plane3DType.GlobalXY:
                    point1.SetXYZ(myAxis[0].X * factor, myAxis[0].Y * factor, myAxis[0].Z * factor);
                    point2.SetXYZ(myAxis[1].X * factor, myAxis[1].Y * factor, myAxis[1].Z * factor);
                    point3.SetXYZ(myAxis[2].X * factor, myAxis[2].Y * factor, myAxis[2].Z * factor);
                    break;
                case Plane3DType.GlobalZX:
                    point1.SetXYZ(myAxis[0].X * factor, myAxis[0].Y * factor, myAxis[0].Z * factor);
                    point2.SetXYZ(myAxis[3].X * factor, myAxis[3].Y * factor, myAxis[3].Z * factor);
                    point3.SetXYZ(myAxis[1].X * factor, myAxis[1].Y * factor, myAxis[1].Z * factor);
                    break;
                // Placement types yield the origin plus direction vectors from it, all multiplied
                // by factor. With P0 = (10,0,0), P1 = (1010,0,0) and factor 1, point2 becomes
                // (1000,0,0).
                case Plane3DType.PlacementXY:
                case Plane3DType.PlacementXYC:
                    point1.SetXYZ(myAxis[0].X * factor, myAxis[0].Y * factor, myAxis[0].Z * factor);
                    point2.SetXYZ((myAxis[1].X - myAxis[0].X) * factor, (myAxis[1].Y - myAxis[0].Y) * factor, (myAxis[1].Z - myAxis[0].Z) * factor);
                    point3.SetXYZ((myAxis[2].X - myAxis[0].X) * factor, (myAxis[2].Y - myAxis[0].Y) * factor, (myAxis[2].Z - myAxis[0].Z) * factor);
                    break;
                case Plane3DType.PlacementZX:
                case Plane3DType.PlacementZXC:
                case Plane3DType.PlacementZ:
                    point1.SetXYZ(myAxis[0].X * factor, myAxis[0].Y * factor, myAxis[0].Z * factor);
                    point2.SetXYZ((myAxis[3].X - myAxis[0].X) * factor, (myAxis[3].Y - myAxis[0].Y) * factor, (myAxis[3].Z - myAxis[0].Z) * factor);
                    point3.SetXYZ((myAxis[1].X - myAxis[0].X) * factor, (myAxis[1].Y - myAxis[0].Y) * factor, (myAxis[1].Z - myAxis[0].Z) * factor);
                    break;
            }

            return true;
        }

        /// <summary>
        /// Empty only means that no successful calculation has happened; input points may still be
        /// set.
        /// </summary>
        public bool IsEmpty()
        {
            return !myMatrixCalculated;
        }

        /// <summary>
        /// Unlike the single setters, this recalculates at once. Clearing the flag first is needed
        /// because CalculateMatrix returns early while the flag is set.
        /// </summary>
        public bool SetAxisPoints(Point3D point1, Point3D point2, Point3D point3, Plane3DType type)
        {
            myPoints[0].X = point1.X;
            myPoints[0].Y = point1.Y;
            myPoints[0].Z = point1.Z;
            myPoints[1].X = point2.X;
            myPoints[1].Y = point2.Y;
            myPoints[1].Z = point2.Z;
            myPoints[2].X = point3.X;
            myPoints[2].Y = point3.Y;
            myPoints[2].Z = point3.Z;
            myMatrixCalculated = false;
            return (CalculateMatrix(type));
        }

        /// <summary>
        /// Each single setter clears the flag so the next CalculateMatrix rebuilds the axes and
        /// matrices. Until then the old matrices remain in the arrays, but the Point3D transforms
        /// refuse to run.
        /// </summary>
        public void SetAxisPoint1(Point3D point)
        {
            myPoints[0].X = point.X;
            myPoints[0].Y = point.Y;
            myPoints[0].Z = point.Z;
            myMatrixCalculated = false;
        }

        public void SetAxisPoint2(Point3D point)
        {
            myPoints[1].X = point.X;
            myPoints[1].Y = point.Y;
            myPoints[1].Z = point.Z;
            myMatrixCalculated = false;
        }

        public void SetAxisPoint3(Point3D point)
        {
            myPoints[2].X = point.X;
            myPoints[2].Y = point.Y;
            myPoints[2].Z = point.Z;
            myMatrixCalculated = false;
        }

        /// <summary>
        /// Expands the determinants for the plane through axis points P0, P1 and P2, so that a*x +
        /// b*y + c*z + d = 0 holds on it. For P0 = (0,0,0), P1 = (1,0,0) and P2 = (0,1,0), only c
        /// is nonzero: c = -1 and d = 0, giving -z = 0. Reads myAxis without checking the flag. The
        /// coefficients are not normalized, so a, b and c scale with the square of the spacing
        /// between the axis points.
        /// </summary>
        public void GetCoefficentsOfPlane(ref double a, ref double b, ref double c, ref double d)
        {
            a = myAxis[1].Y * myAxis[0].Z + myAxis[2].Y * myAxis[1].Z + myAxis[0].Y * myAxis[2].Z - myAxis[1].Y * myAxis[2].Z - myAxis[2].Y * myAxis[0].Z - myAxis[0].Y * myAxis[1].Z;
            b = myAxis[2].X * myAxis[0].Z + myAxis[0].X * myAxis[1].Z + myAxis[1].X * myAxis[2].Z - myAxis[0].X * myAxis[2].Z - myAxis[1].X * myAxis[0].Z - myAxis[2].X * myAxis[1].Z;
            c = myAxis[1].X * myAxis[0].Y + myAxis[0].X * myAxis[2].Y + myAxis[2].X * myAxis[1].Y - myAxis[2].X * myAxis[0].Y - myAxis[1].X * myAxis[2].Y - myAxis[0].X * myAxis[1].Y;
            d = myAxis[0].X * myAxis[1].Y * myAxis[2].Z + myAxis[1].X * myAxis[2].Y * myAxis[0].Z + myAxis[2].X * myAxis[0].Y * myAxis[1].Z - myAxis[2].X * myAxis[1].Y * myAxis[0].Z - myAxis[0].X * myAxis[2].Y * myAxis[1].Z - myAxis[1].X * myAxis[0].Y * myAxis[2].Z;
        }

        /// <summary>
        /// Rejects NaN or infinite coefficients, and a normal whose three components all lie within
        /// 1e-5 of zero, as happens when the three points are collinear or coincide. The tolerance
        /// is absolute and applies to the unnormalized normal.
        /// </summary>
        private bool CheckForCoefficents(double a, double b, double c)
        {
            if (double.IsNaN(a) || double.IsInfinity(a) || double.IsNaN(b) || double.IsInfinity(b) || double.IsNaN(c) || double.IsInfinity(c))
                return false;
            var eps = 0.00001;
            if ((a <= eps) && (a >= -eps) && (b <= eps) && (b >= -eps) && (c <= eps) && (c >= -eps))
                return false;
            return true;
        }

        public bool IsEquationOfPlaneFulfilled()
        {
            var a = 0.0;
            var b = 0.0;
            var c = 0.0;
            var d = 0.0;
            GetCoefficentsOfPlane(ref a, ref b, ref c, ref d);
            return (CheckForCoefficents(a, b, c));
        }

        /// <summary>
        /// Same normal test on a flat buffer laid out as x0,y0,z0,x1,y1,z1,x2,y2,z2.
        /// CalculateMatrix calls it before touching myAxis, so degenerate input leaves the old axes
        /// in place.
        /// </summary>
        public bool IsEquationOfPlaneFulfilled(double[] dbuf)
        {
            var a = dbuf[4] * dbuf[2] + dbuf[7] * dbuf[5] + dbuf[1] * dbuf[8] -
                dbuf[4] * dbuf[8] - dbuf[7] * dbuf[2] - dbuf[1] * dbuf[5];
            var b = dbuf[6] * dbuf[2] + dbuf[0] * dbuf[5] + dbuf[3] * dbuf[8] -
                dbuf[0] * dbuf[8] - dbuf[3] * dbuf[2] - dbuf[6] * dbuf[5];
            var c = dbuf[3] * dbuf[1] + dbuf[0] * dbuf[7] + dbuf[6] * dbuf[4] -
                dbuf[6] * dbuf[1] - dbuf[3] * dbuf[7] - dbuf[0] * dbuf[4];
            return (CheckForCoefficents(a, b, c));
        }

        /// <summary>
        /// Evaluates the plane equation at the point and accepts residuals within plus or minus
        /// eps, inclusive. Because the coefficients are unnormalized, the residual is the distance
        /// to the plane times the normal's length, not the distance itself.
        /// </summary>
        public bool DoesPointFulfillTheEquationOfPlane(ref Point3D point, double eps)
        {
            var a = 0.0;
            var b = 0.0;
            var c = 0.0;
            var d = 0.0;

            GetCoefficentsOfPlane(ref a, ref b, ref c, ref d);
            var dx = a * point.X + b * point.Y + c * point.Z + d;
            if (dx > eps) return false;
            if (dx < -eps) return false;
            return true;
        }

        /// <summary>
        /// Derives Euler angles in degrees that turn the frame in dbuf (origin, X point, Y point)
        /// onto the global axes. roz swings the X direction into the XZ plane, roy lays it on +X,
        /// and rox turns the Y point into the XY plane. For an origin at zero and X point
        /// (0,1000,0): dx = 0, dy = 1000, roz = Atan2(-1000, 0) = -90 degrees.
        /// </summary>
        private void GetBackRotationValues(double[] dbuf, ref double rox, ref double roy, ref double roz)
        {
            var dx = dbuf[3] - dbuf[0];
            var dy = dbuf[4] - dbuf[1];
            var dz = dbuf[5] - dbuf[2];
            var dxz = dbuf[6] - dbuf[0];
            var dyz = dbuf[7] - dbuf[1];
            var dzz = dbuf[8] - dbuf[2];
            double sa;
            double ca;
            // Each angle is taken from Atan2 except when both of its inputs are zero. In that
            // case the angle is set to zero.
            if ((dx != 0.0) || (dy != 0.0))
            {
                roz = Math.Atan2((-dy), dx);
                // sa receives the cosine and ca the sine of roz, and the formulas below use them
                // with that meaning.
                sa = Math.Cos(roz);
                ca = Math.Sin(roz);
            }
            else
            {
                roz = 0.0;
                sa = 1.0;
                ca = 0.0;
            }
            double cb;
            double sb;
            // dxx is the X direction's x component after the Z rotation, which equals its length
            // in the XY plane. With dx = 3 and dy = 4: cos = 0.6, sin = -0.8, so dxx = 1.8 + 3.2 =
            // 5.
            var dxx = dx * sa - dy * ca;
            if ((dxx != 0.0) || (dz != 0.0))
            {
                roy = Math.Atan2(dz, dxx);
                sb = Math.Sin(roy);
                cb = Math.Cos(roy);
            }
            else
            {
                roy = 0.0;
                sb = 0.0;
                cb = 1.0;
            }
            // dyx is the Y point's y component after the Z and Y rotations, and dxy is its negated
            // z component, so Atan2 gives the X rotation that brings the Y point onto the XY plane
            // with positive y.
            var dxy = dxz * sa * sb - dyz * ca * sb - dzz * cb;
            var dyx = dxz * ca + dyz * sa;
            if ((dxy != 0.0) || (dyx != 0.0))
                rox = Math.Atan2(dxy, dyx);
            else
                rox = 0.0;
            // Converted to degrees because the matrix rotation helpers take degrees.
            var convfac = 180.0 / Math.PI;
            rox *= convfac;
            roy *= convfac;
            roz *= convfac;
        }

        /// <summary>
        /// Sets the row-major 3x4 identity: the diagonal at 0, 5 and 10 becomes one and the
        /// translation at 3, 7 and 11 becomes zero.
        /// </summary>
        private void MatrixInitialize(ref double[] mtx)
        {
            mtx[0] = 1.0;
            mtx[1] = 0.0;
            mtx[2] = 0.0;
            mtx[3] = 0.0;
            mtx[4] = 0.0;
            mtx[5] = 1.0;
            mtx[6] = 0.0;
            mtx[7] = 0.0;
            mtx[8] = 0.0;
            mtx[9] = 0.0;
            mtx[10] = 1.0;
            mtx[11] = 0.0;
        }

        /// <summary>
        /// Adds to the translation column only, which composes the shift after whatever the matrix
        /// already does.
        /// </summary>
        private void MatrixTranslate(double dx, double dy, double dz, ref double[] mtx)
        {
            mtx[3] += dx;
            mtx[7] += dy;
            mtx[11] += dz;
        }

        /// <summary>
        /// Mixes rows 1 and 2, including their translation entries, so the rotation applies after
        /// the existing transform. Angles are in degrees: with 90 on an identity matrix, (0,1,0)
        /// maps to (0,0,1).
        /// </summary>
        private void MatrixRotateX(double rox, ref double[] mtx)
        {
            var grad = rox * Math.PI / 180.0;
            var s = Math.Sin(grad);
            var c = Math.Cos(grad);
            for (var i = 0; i < 4; i++)
            {
                var r = mtx[4 + i] * c - mtx[8 + i] * s;
                mtx[8 + i] = mtx[4 + i] * s + mtx[8 + i] * c;
                mtx[4 + i] = r;
            }
        }

        /// <summary>
        /// Mixes rows 0 and 2 in the same after-the-fact way; with 90 on an identity matrix,
        /// (1,0,0) maps to (0,0,-1).
        /// </summary>
        private void MatrixRotateY(double roy, ref double[] mtx)
        {
            var grad = roy * Math.PI / 180.0;
            var s = Math.Sin(grad);
            var c = Math.Cos(grad);
            for (var i = 0; i < 4; i++)
            {
                var r = mtx[i] * c + mtx[8 + i] * s;
                mtx[8 + i] = (-mtx[i]) * s + mtx[8 + i] * c;
                mtx[i] = r;
            }
        }

        /// <summary>
        /// Mixes rows 0 and 1; with 90 on an identity matrix, (1,0,0) maps to (0,1,0).
        /// </summary>
        private void MatrixRotateZ(double roz, ref double[] mtx)
        {
            var grad = roz * Math.PI / 180.0;
            var s = Math.Sin(grad);
            var c = Math.Cos(grad);
            for (var i = 0; i < 4; i++)
            {
                var r = mtx[i] * c - mtx[4 + i] * s;
                mtx[4 + i] = mtx[i] * s + mtx[4 + i] * c;
                mtx[i] = r;
            }
        }

        /// <summary>
        /// Rebuilds the plane from sample points passed through its own global matrix. That matrix
        /// first goes into Matrix3D's 4x4 form, with the 3x4 rows as columns and the translation as
        /// the fourth row.
        /// </summary>
        public void transformMatrixPlane()
        {
            // The loop below steps by 4 through this buffer, so the sampled points are (0,0,0),
            // (1000,0,0) and (1000,1000,0).
            var unitPoints = new double[] { 0.0, 0.0, 0.0, 0.0, 1000.0, 0.0, 0.0, 0.0, 1000.0, 1000.0, 0.0, 0.0 };
            var matrix = new double[12];
            GetGlobalMatrix(ref matrix);
            var transformation = new Matrix3D(matrix[0], matrix[4], matrix[8], 0.0, matrix[1], matrix[5], matrix[9], 0.0, matrix[2], matrix[6], matrix[10], 0.0, matrix[3], matrix[7], matrix[11], 1.0);
            var points = new List<Point3D>();
            for (var i = 0; i < 9; i += 4)
                points.Add(transformation.Transform(new Point3D(unitPoints[i], unitPoints[i + 1], unitPoints[i + 2])));
            // The new plane is calculated as GlobalXY and copied over this one, input points
            // included; if that calculation fails, the copy leaves this plane uncalculated.
            var plane = new Plane3D(points[0], points[1], points[2]);
            plane.CalculateMatrix(Plane3DType.GlobalXY);
            plane.CopyTo(this);
        }

        /// <summary>
        /// Returns true at once with mtx untouched when the plane is already calculated, so mtx is
        /// only filled while CalculateMatrix runs or on an uncalculated plane. tolocal equal to 1
        /// gives the global-to-local matrix; any other value gives its inverse.
        /// </summary>
        public bool GetTransformationMatrix(double[] dbuf, int tolocal, ref double[] mtx)
        {
            if (myMatrixCalculated) return true;
            double rox = 0.0, roy = 0.0, roz = 0.0;
            GetBackRotationValues(dbuf, ref rox, ref roy, ref roz);
            // Each helper left-multiplies, so the local matrix translates first and then rotates
            // about Z, Y and X in that order. The global matrix undoes those steps in reverse
            // order with negated angles.
            MatrixInitialize(ref mtx);
            if (tolocal == 1)
            {
                MatrixTranslate(-dbuf[0], -dbuf[1], -dbuf[2], ref mtx);
                MatrixRotateZ(roz, ref mtx);
                MatrixRotateY(roy, ref mtx);
                MatrixRotateX(rox, ref mtx);
                return true;
            }
            MatrixRotateX(-rox, ref mtx);
            MatrixRotateY(-roy, ref mtx);
            MatrixRotateZ(-roz, ref mtx);
            MatrixTranslate(dbuf[0], dbuf[1], dbuf[2], ref mtx);
            return true;
        }

        /// <summary>
        /// Returns true without work when already calculated, so callers must clear the flag to
        /// recompute. On success it replaces myAxis and both matrices; for a degenerate point set
        /// it returns false and changes nothing.
        /// </summary>
        public bool CalculateMatrix(Plane3DType _type)
        {
            if (myMatrixCalculated) return true;
            var x = new double[9];
            x[0] = myPoints[0].X;
            x[1] = myPoints[0].Y;
            x[2] = myPoints[0].Z;
            x[3] = myPoints[1].X;
            x[4] = myPoints[1].Y;
            x[5] = myPoints[1].Z;
            // PlacementZ uses only the first two input points. The third is replaced by a helper,
            // and the method continues as PlacementZX with the second point as the Z direction and
            // the helper as the X direction.
            if (_type != Plane3DType.PlacementZ)
            {
                x[6] = myPoints[2].X;
                x[7] = myPoints[2].Y;
                x[8] = myPoints[2].Z;
            }
            else
            {
                // If the Z direction rises more than one unit in z, the helper is offset 100 along
                // global x; otherwise it is offset 100 along global z. For P0 = (0,0,0) and P1 =
                // (0,0,500), |500 - 0| > 1, so the helper is (100,0,0).
                if (Math.Abs(x[5] - x[2]) > 1.0)
                {
                    x[6] = x[0] + 100.0;
                    x[7] = x[1];
                    x[8] = x[2];
                }
                else
                {
                    x[6] = x[0];
                    x[7] = x[1];
                    x[8] = x[2] + 100.0;
                }
                _type = Plane3DType.PlacementZX;
            }
            if (!IsEquationOfPlaneFulfilled(x)) return false;
            var p = new Point3D[4];
            for (var i = 0U; i < 4; i++)
                p[i] = new Point3D();
            // Holds the lengths for the X, Y and Z axes. The sentinel marks a slot that no case
            // filled, and it is replaced by 1000 below.
            var dfac2 = new double[3] { -1.4121953e+07, -1.4121953e+07, -1.4121953e+07 };
            switch (_type)
            {
                // In ZX types the second input point is the Z axis and the third the X axis; p[2]
                // starts at zero and is built from them in each of these cases.
                case Plane3DType.GlobalZX:
                case Plane3DType.PlacementZXC:
                case Plane3DType.PlacementZX:
                    p[0].X = x[0];
                    p[0].Y = x[1];
                    p[0].Z = x[2];
                    p[1].X = x[6];
                    p[1].Y = x[7];
                    p[1].Z = x[8];
                    p[2].X = 0.0;
                    p[2].Y = 0.0;
                    p[2].Z = 0.0;
                    p[3].X = x[3];
                    p[3].Y = x[4];
                    p[3].Z = x[5];
                    if (_type == Plane3DType.GlobalZX)
                    {
                        // GlobalZX treats the inputs as positions and turns them into directions
                        // from P0 before building Y from Z and X; X and Z keep their given
                        // directions and default lengths.
                        p[3] = Point3D.Subtract(p[3], p[0]);
                        p[1] = Point3D.Subtract(p[1], p[0]);
                        p[2] = Point3D.VectorProduct(p[3], p[1]);
                    }
                    if (_type == Plane3DType.PlacementZXC)
                    {
                        // PlacementZXC keeps the given Z length, measured from the zero vector in
                        // p[2], then rebuilds Z from X and Y so that X keeps its direction.
                        dfac2[2] = p[2].GetDistance(p[3]);
                        p[2] = Point3D.VectorProduct(p[3], p[1]);
                        p[3] = Point3D.VectorProduct(p[1], p[2]);
                    }
                    if (_type == Plane3DType.PlacementZX)
                    {
                        // PlacementZX keeps the given X length and rebuilds X instead, so Z keeps
                        // its direction.
                        dfac2[0] = p[2].GetDistance(p[1]);
                        p[2] = Point3D.VectorProduct(p[3], p[1]);
                        p[1] = Point3D.VectorProduct(p[2], p[3]);
                    }
                    break;
                // In XY types the second input is the X axis and the third lies toward Y; p[3]
                // starts at zero.
                case Plane3DType.GlobalXY:
                case Plane3DType.PlacementXYC:
                case Plane3DType.PlacementXY:
                    p[0].X = x[0];
                    p[0].Y = x[1];
                    p[0].Z = x[2];
                    p[1].X = x[3];
                    p[1].Y = x[4];
                    p[1].Z = x[5];
                    p[2].X = x[6];
                    p[2].Y = x[7];
                    p[2].Z = x[8];
                    p[3].X = 0.0;
                    p[3].Y = 0.0;
                    p[3].Z = 0.0;
                    if (_type == Plane3DType.GlobalXY)
                    {
                        // GlobalXY records the distances of both input points from P0 before
                        // turning them into directions. It then builds Z from X and Y and rebuilds
                        // Y from Z and X.
                        dfac2[0] = p[0].GetDistance(p[1]);
                        dfac2[1] = p[0].GetDistance(p[2]);
                        p[1] = Point3D.Subtract(p[1], p[0]);
                        p[2] = Point3D.Subtract(p[2], p[0]);
                        p[3] = Point3D.VectorProduct(p[1], p[2]);
                        p[2] = Point3D.VectorProduct(p[3], p[1]);
                    }
                    if (_type == Plane3DType.PlacementXYC)
                    {
                        // PlacementXYC keeps the given Y length, measured from the zero vector in
                        // p[3], while X takes the default.
                        dfac2[1] = p[3].GetDistance(p[2]);
                        p[3] = Point3D.VectorProduct(p[1], p[2]);
                        p[2] = Point3D.VectorProduct(p[3], p[1]);
                    }
                    // PlacementXY only adds the Z direction; Y is used as given, and all lengths
                    // default to 1000.
                    if (_type == Plane3DType.PlacementXY)
                        p[3] = Point3D.VectorProduct(p[1], p[2]);
                    break;
            }
            // Every case leaves p[1] to p[3] as directions, so adding P0 turns them into positions
            // before their lengths are applied.
            p[1] = Point3D.Add(p[1], p[0]);
            p[2] = Point3D.Add(p[2], p[0]);
            p[3] = Point3D.Add(p[3], p[0]);
            // For GlobalXY with P0 at the origin, P1 at (500,0,0) and P2 at (0,200,0), slots 0 and
            // 1 hold the two distances GetDistance reported and slot 2 falls back to 1000.
            dfac2[0] = dfac2[0] != -1.4121953e+07 ? dfac2[0] : 1000.0;
            dfac2[1] = dfac2[1] != -1.4121953e+07 ? dfac2[1] : 1000.0;
            dfac2[2] = dfac2[2] != -1.4121953e+07 ? dfac2[2] : 1000.0;
            p[1].ExtendDistance(-dfac2[0], p[1], p[0]);
            p[2].ExtendDistance(-dfac2[1], p[2], p[0]);
            p[3].ExtendDistance(-dfac2[2], p[3], p[0]);

            myAxis[0].SetXYZ(p[0].X, p[0].Y, p[0].Z);
            myAxis[1].SetXYZ(p[1].X, p[1].Y, p[1].Z);
            myAxis[2].SetXYZ(p[2].X, p[2].Y, p[2].Z);
            myAxis[3].SetXYZ(p[3].X, p[3].Y, p[3].Z);
            // The matrices come from the final origin, X point and Y point only; the Z point is
            // stored in myAxis but does not feed them.
            var _mtxGlobal = new double[12];
            x[0] = p[0].X;
            x[1] = p[0].Y;
            x[2] = p[0].Z;
            x[3] = p[1].X;
            x[4] = p[1].Y;
            x[5] = p[1].Z;
            x[6] = p[2].X;
            x[7] = p[2].Y;
            x[8] = p[2].Z;
            // Both calls run while the flag is still false, so neither returns early. The same
            // buffer can be reused because each call starts by resetting it to identity.
            if (!GetTransformationMatrix(x, 0, ref _mtxGlobal))
                return false;
            for (uint i = 0; i < 12; i++)
                myGlobalMatrix[i] = _mtxGlobal[i];

            if (!GetTransformationMatrix(x, 1, ref _mtxGlobal))
                return false;
            for (uint i = 0; i < 12; i++)
                myLocalMatrix[i] = _mtxGlobal[i];
            // Set last, so the flag turns true only after both matrices are stored.
            myMatrixCalculated = true;
            return true;
        }

        /// <summary>
        /// Returns the four axis points scaled by factor, or returns false with the outputs
        /// untouched when uncalculated.
        /// </summary>
        public bool GetCoordinateSystem(ref Point3D point1, ref Point3D point2, ref Point3D point3, ref Point3D point4, double factor = 1)
        {
            if (!myMatrixCalculated)
            {
                return false;
            }

            point1.SetXYZ(myAxis[0].X * factor, myAxis[0].Y * factor, myAxis[0].Z * factor);
            point2.SetXYZ(myAxis[1].X * factor, myAxis[1].Y * factor, myAxis[1].Z * factor);
            point3.SetXYZ(myAxis[2].X * factor, myAxis[2].Y * factor, myAxis[2].Z * factor);
            point4.SetXYZ(myAxis[3].X * factor, myAxis[3].Y * factor, myAxis[3].Z * factor);
            return true;
        }

        [Obsolete("GetSylezaCoordinateSystem will soon be deprecated. Use GetCoordinateSystem instead.")]
        public bool GetSylezaCoordinateSystem(ref Point3D point1, ref Point3D point2, ref Point3D point3, ref Point3D point4)
        {
            return GetCoordinateSystem(ref point1, ref point2, ref point3, ref point4);
        }

        /// <summary>
        /// Returns a new point built from the axis point, or a default Point3D when uncalculated;
        /// the result alone cannot tell an empty plane from an axis point at the default
        /// coordinates.
        /// </summary>
        public Point3D P0()
        {
            if (!myMatrixCalculated) return new Point3D();
            return new Point3D(myAxis[0]);
        }

        public Point3D P1()
        {
            if (!myMatrixCalculated) return new Point3D();
            return new Point3D(myAxis[1]);
        }

        public Point3D P2()
        {
            if (!myMatrixCalculated) return new Point3D();
            return new Point3D(myAxis[2]);
        }

        public Point3D P3()
        {
            if (!myMatrixCalculated) return new Point3D();
            return new Point3D(myAxis[3]);
        }

        /// <summary>
        /// Empty list when uncalculated; otherwise the four axis points in order.
        /// </summary>
        public List<Point3D> GetPoints()
        {
            var vec = new List<Point3D>();
            if (myMatrixCalculated)
                for (var i = 0; i < 4; i++) vec.Add(myAxis[i]);
            return vec;
        }

        /// <summary>
        /// The caller's array must hold at least 12 values; the contents are copied whether or not
        /// the plane is calculated.
        /// </summary>
        public void GetGlobalMatrix(ref double[] matrix)
        {
            for (var i = 0U; i < 12; i++)
                matrix[i] = myGlobalMatrix[i];
        }

        public void GetLocalMatrix(ref double[] matrix)
        {
            for (var i = 0U; i < 12; i++)
                matrix[i] = myLocalMatrix[i];
        }

        /// <summary>
        /// Applies a row-major 3x4 matrix h, as filled by GetGlobalMatrix or GetLocalMatrix, to the
        /// point in pi; po must already have three elements.
        /// </summary>
        public static void Transform(double[] pi, double[] h, ref double[] po)
        {
            po[0] = pi[0] * h[0] + pi[1] * h[1] + pi[2] * h[2] + h[3];
            po[1] = pi[0] * h[4] + pi[1] * h[5] + pi[2] * h[6] + h[7];
            po[2] = pi[0] * h[8] + pi[1] * h[9] + pi[2] * h[10] + h[11];
        }

        /// <summary>
        /// Reads the inputs into locals first, because x1 is overwritten before y1 and z1 are
        /// computed. Uses myLocalMatrix without checking the flag, so while that matrix is still
        /// all zero, as after construction without a type, every point maps to (0,0,0).
        /// </summary>
        public void TransformIntoLocalPlane(ref double x1, ref double y1, ref double z1)
        {
            var dx = x1;
            var dy = y1;
            var dz = z1;

            x1 = dx * myLocalMatrix[0] + dy * myLocalMatrix[1] + dz * myLocalMatrix[2] + myLocalMatrix[3];
            y1 = dx * myLocalMatrix[4] + dy * myLocalMatrix[5] + dz * myLocalMatrix[6] + myLocalMatrix[7];
            z1 = dx * myLocalMatrix[8] + dy * myLocalMatrix[9] + dz * myLocalMatrix[10] + myLocalMatrix[11];
        }

        /// <summary>
        /// Returns false and leaves the point unchanged when uncalculated.
        /// </summary>
        public bool TransformIntoLocalPlane(ref Point3D point)
        {
            if (!myMatrixCalculated)
                return false;
            var dbuf = new double[3];
            dbuf[0] = point.X;
            dbuf[1] = point.Y;
            dbuf[2] = point.Z;
            TransformIntoLocalPlane(ref dbuf[0], ref dbuf[1], ref dbuf[2]);
            point.SetXYZ(dbuf[0], dbuf[1], dbuf[2]);
            return true;
        }

        /// <summary>
        /// The list keeps its entries; each one is updated through SetXYZ.
        /// </summary>
        public bool TransformIntoLocalPlane(ref List<Point3D> points)
        {
            if (!myMatrixCalculated)
                return false;
            var dbuf = new double[3];
            for (var i = 0; i < points.Count; i++)
            {
                dbuf[0] = points[i].X;
                dbuf[1] = points[i].Y;
                dbuf[2] = points[i].Z;
                TransformIntoLocalPlane(ref dbuf[0], ref dbuf[1], ref dbuf[2]);
                points[i].SetXYZ(dbuf[0], dbuf[1], dbuf[2]);
            }
            return true;
        }

        /// <summary>
        /// Maps plane coordinates back to global ones through myGlobalMatrix, again without
        /// checking the flag.
        /// </summary>
        public void TransformIntoGlobalPlane(ref double x1, ref double y1, ref double z1)
        {
            var dx = x1;
            var dy = y1;
            var dz = z1;

            x1 = dx * myGlobalMatrix[0] + dy * myGlobalMatrix[1] + dz * myGlobalMatrix[2] + myGlobalMatrix[3];
            y1 = dx * myGlobalMatrix[4] + dy * myGlobalMatrix[5] + dz * myGlobalMatrix[6] + myGlobalMatrix[7];
            z1 = dx * myGlobalMatrix[8] + dy * myGlobalMatrix[9] + dz * myGlobalMatrix[10] + myGlobalMatrix[11];
        }

        public bool TransformIntoGlobalPlane(ref Point3D point)
        {
            if (!myMatrixCalculated)
                return false;
            var dbuf = new double[3];
            dbuf[0] = point.X;
            dbuf[1] = point.Y;
            dbuf[2] = point.Z;
            TransformIntoGlobalPlane(ref dbuf[0], ref dbuf[1], ref dbuf[2]);
            point.SetXYZ(dbuf[0], dbuf[1], dbuf[2]);
            return true;
        }

        public bool TransformIntoGlobalPlane(ref List<Point3D> points)
        {
            if (!myMatrixCalculated)
                return false;
            var dbuf = new double[3];
            for (var i = 0; i < points.Count; i++)
            {
                dbuf[0] = points[i].X;
                dbuf[1] = points[i].Y;
                dbuf[2] = points[i].Z;
                TransformIntoGlobalPlane(ref dbuf[0], ref dbuf[1], ref dbuf[2]);
                points[i].SetXYZ(dbuf[0], dbuf[1], dbuf[2]);
            }
            return true;
        }

        /// <summary>
        /// Reflects the point across the plane: the local XY plane is the plane itself, so negating
        /// local z mirrors the point. Local (3,4,5) becomes (3,4,-5) before returning to global
        /// coordinates.
        /// </summary>
        public bool GetMirrorPoint(ref Point3D point)
        {
            if (!myMatrixCalculated) return false;
            TransformIntoLocalPlane(ref point);
            point.Z *= -1.0;
            TransformIntoGlobalPlane(ref point);
            return true;
        }

        /// <summary>
        /// Flattens the four axis points into obuf as x,y,z triples in the order P0, P1, P2, P3;
        /// obuf needs 12 elements.
        /// </summary>
        private void GetMyAxisCoordinates(ref double[] obuf)
        {
            for (var i = 0U; i < 4; i++)
            {
                obuf[i * 3] = myAxis[i].X;
                obuf[i * 3 + 1] = myAxis[i].Y;
                obuf[i * 3 + 2] = myAxis[i].Z;
            }
        }

        /// <summary>
        /// Projects the point onto the plane along its normal by zeroing local z.
        /// </summary>
        public bool GetPerpendicularPoint(ref Point3D point)
        {
            if (!myMatrixCalculated) return false;
            TransformIntoLocalPlane(ref point);
            point.Z = 0.0;
            TransformIntoGlobalPlane(ref point);
            return true;
        }

        /// <summary>
        /// Rebuilds myPoints, the frame and both matrices after the axis points have been moved.
        /// Recalculating as GlobalXY would place the Z point at the default length, so it is saved
        /// first and written back afterwards.
        /// </summary>
        private bool SyncMyPointsWithMyAxis()
        {
            if (!myMatrixCalculated)
                return false;
            for (var i = 0; i < 3; i++)
            {
                myPoints[i].SetXYZ(myAxis[i].X, myAxis[i].Y, myAxis[i].Z);
            }
            double[] dbuf = new double[3];
            dbuf[0] = myAxis[3].X;
            dbuf[1] = myAxis[3].Y;
            dbuf[2] = myAxis[3].Z;
            // Cleared so that CalculateMatrix does not return early.
            myMatrixCalculated = false;
            var retval = CalculateMatrix(Plane3DType.GlobalXY);
            myAxis[3].SetXYZ(dbuf[0], dbuf[1], dbuf[2]);
            return retval;
        }

        /// <summary>
        /// Shifts all four axis points by the offset from P0 to point1, so P0 lands on point1 and
        /// the frame keeps its orientation. The offset is read before the loop, so passing one of
        /// this plane's own axis points, as the Exchange methods do, still moves by the full
        /// amount.
        /// </summary>
        public bool Move(Point3D point1)
        {
            if (!myMatrixCalculated) return false;
            var dx = point1.X - myAxis[0].X;
            var dy = point1.Y - myAxis[0].Y;
            var dz = point1.Z - myAxis[0].Z;
            for (var i = 0; i < 4; i++)
            {
                myAxis[i].X += dx;
                myAxis[i].Y += dy;
                myAxis[i].Z += dz;
            }
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Gives the axis points in the current local frame. P0 maps to the origin, P1 onto the X
        /// axis and P2 into the XY plane, so indices 2, 5 and 8 are zero up to rounding, while
        /// index 11 holds the Z point's height above the plane.
        /// </summary>
        private void TransformMyAxisCoordinatesToLocal(ref double[] obuf)
        {
            GetMyAxisCoordinates(ref obuf);
            TransformIntoLocalPlane(ref obuf[0], ref obuf[1], ref obuf[2]);
            TransformIntoLocalPlane(ref obuf[3], ref obuf[4], ref obuf[5]);
            TransformIntoLocalPlane(ref obuf[6], ref obuf[7], ref obuf[8]);
            TransformIntoLocalPlane(ref obuf[9], ref obuf[10], ref obuf[11]);
        }

        /// <summary>
        /// Maps a 12-value buffer back to global coordinates with the current global matrix and
        /// stores it as the new axis points; myPoints and the matrices stay stale until
        /// SyncMyPointsWithMyAxis runs. It works on a copy, so iobuf changes only when
        /// return_val_on_iobuf is true.
        /// </summary>
        private void TransformMyAxisCoordinatesToGlobal(ref double[] iobuf, bool return_val_on_iobuf)
        {
            double[] obuf = new double[12];
            Array.Copy(iobuf, 0, obuf, 0, 12);
            TransformIntoGlobalPlane(ref obuf[0], ref obuf[1], ref obuf[2]);
            TransformIntoGlobalPlane(ref obuf[3], ref obuf[4], ref obuf[5]);
            TransformIntoGlobalPlane(ref obuf[6], ref obuf[7], ref obuf[8]);
            TransformIntoGlobalPlane(ref obuf[9], ref obuf[10], ref obuf[11]);
            myAxis[0].SetXYZ(obuf[0], obuf[1], obuf[2]);
            myAxis[1].SetXYZ(obuf[3], obuf[4], obuf[5]);
            myAxis[2].SetXYZ(obuf[6], obuf[7], obuf[8]);
            myAxis[3].SetXYZ(obuf[9], obuf[10], obuf[11]);
            if (return_val_on_iobuf)
                Array.Copy(obuf, 0, iobuf, 0, 12);
        }

        /// <summary>
        /// Moves the plane by dx, dy and dz measured along its own axes; dx = 10 shifts every axis
        /// point 10 units along the current X direction.
        /// </summary>
        public bool MoveInlocal(double dx, double dy, double dz)
        {
            if (!myMatrixCalculated) return false;
            var obuf = new double[12];
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            // If the Z point lies in the plane, it is lifted to local height 1000 so that the
            // points written back keep it off the plane; the other move and rotate methods do the
            // same.
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            for (var i = 0; i < 4; i++)
            {
                obuf[i * 3] += dx;
                obuf[i * 3 + 1] += dy;
                obuf[i * 3 + 2] += dz;
            }
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Shifts the plane along its normal by dist. The first three points sit at local z of
        /// zero, so setting their z to dist equals adding it; the Z point gets dist added to its
        /// own height.
        /// </summary>
        public bool MoveInLocalZ(double dist)
        {
            if (!myMatrixCalculated) return false;
            var obuf = new double[12];
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            obuf[8] = obuf[5] = obuf[2] = dist;
            obuf[11] += dist;
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Rotates the x,y part of all four buffered points counterclockwise by drot degrees about
        /// local Z, leaving z alone; 90 turns (1000,0) into about (0,1000).
        /// </summary>
        private void RotateCoordinatesAroundZAxis(ref double[] dbuf, double drot)
        {
            double dx;
            double dy;
            var cosin = Math.Cos(drot * Math.PI / 180.0);
            var sinus = Math.Sin(drot * Math.PI / 180.0);
            dx = dbuf[0];
            dy = dbuf[1];
            dbuf[0] = dx * cosin - dy * sinus;
            dbuf[1] = dx * sinus + dy * cosin;
            dx = dbuf[3];
            dy = dbuf[4];
            dbuf[3] = dx * cosin - dy * sinus;
            dbuf[4] = dx * sinus + dy * cosin;
            dx = dbuf[6];
            dy = dbuf[7];
            dbuf[6] = dx * cosin - dy * sinus;
            dbuf[7] = dx * sinus + dy * cosin;
            dx = dbuf[9];
            dy = dbuf[10];
            dbuf[9] = dx * cosin - dy * sinus;
            dbuf[10] = dx * sinus + dy * cosin;
        }

        /// <summary>
        /// Rotates about local Y by drot degrees. For the first three points it uses only x and
        /// overwrites z, which relies on their z being zero as in the local frame; their y is kept.
        /// Only the Z point, at indices 9 and 11, gets the full rotation. With drot = 90,
        /// (1000,0,0) goes to about (0,0,-1000).
        /// </summary>
        private void RotateCoordinatesInXZAroundYAxis(ref double[] dbuf, double drot)
        {
            double dx;
            var rad_per_deg = Math.PI / 180.0;
            var cosin = Math.Cos(-drot * rad_per_deg);
            var sinus = Math.Sin(-drot * rad_per_deg);
            dx = dbuf[0];
            dbuf[0] = dx * cosin;
            dbuf[2] = dx * sinus;
            dx = dbuf[3];
            dbuf[3] = dx * cosin;
            dbuf[5] = dx * sinus;
            dx = dbuf[6];
            dbuf[6] = dx * cosin;
            dbuf[8] = dx * sinus;
            var dz = dbuf[11];
            dx = dbuf[9];
            dbuf[9] = dx * cosin - dz * sinus;
            dbuf[11] = dz * cosin + dx * sinus;
        }

        /// <summary>
        /// Turns the plane by drot degrees about a line through point1 and point2 after both are
        /// dropped onto the plane, since their local z is discarded. Copies are transformed, so the
        /// points passed in keep their coordinates.
        /// </summary>
        public bool Rotate(Point3D _point1, Point3D _point2, double drot)
        {
            if (!myMatrixCalculated) return false;
            var point1 = new Point3D(_point1);
            var point2 = new Point3D(_point2);
            if (!TransformIntoLocalPlane(ref point1) || !TransformIntoLocalPlane(ref point2))
                return false;
            var dx0 = 0.0;
            var dy0 = 0.0;
            var dz0 = 0.0;
            var dx1 = 0.0;
            var dy1 = 0.0;
            var dz1 = 0.0;
            point1.GetXYZ(ref dx0, ref dy0, ref dz0);
            dz0 = 0.0;
            point2.GetXYZ(ref dx1, ref dy1, ref dz1);
            dz1 = 0.0;
            double drot0;
            var dxx = dx1 - dx0;
            var dxy = dy1 - dy0;

            var obuf = new double[12];
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            // Shifts x and y of all points so that the line passes through the local origin; the
            // shift is undone after rotating.
            for (var i = 0; i < 12; i += 3)
            {
                obuf[i] -= dx0;
                obuf[i + 1] -= dy0;
            }
            // Coinciding projections leave no line, so the plane is turned about its normal
            // through point1 instead.
            if ((Math.Abs(dxx) < eps) && (Math.Abs(dxy) < eps))
            {
                RotateCoordinatesAroundZAxis(ref obuf, drot);
            }
            else
            {
                // drot0 is the line's angle in the plane; axis-aligned lines get fixed angles
                // instead of the division inside Atan. For direction (1,1), drot0 is 45: the first
                // turn of 45 lays the line on +Y, the Y rotation turns about it, and the last turn
                // puts it back.
                if (Math.Abs(dxx) < eps)
                    drot0 = dxy > 0.0 ? 90.0 : 270.0;
                else if (Math.Abs(dxy) < eps)
                    drot0 = dxx > 0.0 ? 0.0 : 180.0;
                else
                    drot0 = Math.Atan(dxy / dxx) * 180.0 / Math.PI;
                RotateCoordinatesAroundZAxis(ref obuf, -drot0 + 90.0);
                RotateCoordinatesInXZAroundYAxis(ref obuf, drot);
                RotateCoordinatesAroundZAxis(ref obuf, drot0 - 90.0);
            }
            for (var i = 0; i < 12; i += 3)
            {
                obuf[i] += dx0;
                obuf[i + 1] += dy0;
            }
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Turns the plane about its own X axis through P0. The Z turn of 90 puts X onto Y, the Y
        /// rotation turns about it, and -90 turns back.
        /// </summary>
        public bool RotateX(double drot)
        {
            if (!myMatrixCalculated) return false;
            var obuf = new double[12];
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            RotateCoordinatesAroundZAxis(ref obuf, 90.0);
            RotateCoordinatesInXZAroundYAxis(ref obuf, drot);
            RotateCoordinatesAroundZAxis(ref obuf, -90.0);
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Turns the plane about its X axis by an angle from the point's local y and z. Local (x,
        /// 0, 5) gives 90, (x, -3, 0) gives 180, and (x, 10, 10) gives Atan(10 / -10) = -45
        /// degrees.
        /// </summary>
        public bool RotateX(Point3D point1)
        {
            if (!myMatrixCalculated) return false;
            if (!TransformIntoLocalPlane(ref point1))
                return false;
            double dx1 = 0.0;
            double dy1 = 0.0;
            double dz1 = 0.0;
            point1.GetXYZ(ref dx1, ref dy1, ref dz1);
            var obuf = new double[12];
            double drot;
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            if (Math.Abs(dy1) < eps) drot = dz1 > 0.0 ? 90.0 : -90.0;
            else if (Math.Abs(dz1) < eps) drot = dy1 > 0.0 ? 0.0 : 180.0;
            else drot = Math.Atan(dz1 / (-dy1)) * 180.0 / Math.PI;
            RotateCoordinatesAroundZAxis(ref obuf, 90.0);
            RotateCoordinatesInXZAroundYAxis(ref obuf, drot);
            RotateCoordinatesAroundZAxis(ref obuf, -90.0);
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            // The point goes back to global coordinates before SyncMyPointsWithMyAxis replaces the
            // matrices. The same global matrix whose inverse took it to local therefore restores
            // the coordinates it came in with.
            TransformIntoGlobalPlane(ref point1);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Turns about an axis parallel to the plane's X axis through _point. plane1 is a helper
        /// frame built on the origin, the Z point and the Y point. In that frame, point1 holds
        /// _point's position relative to the current origin.
        /// </summary>
        public bool RotateX(double drot, Point3D _point)
        {
            if (!myMatrixCalculated) return false;
            var point1 = new Point3D(_point);
            var plane1 = new Plane3D(myAxis[0], myAxis[3], myAxis[2], Plane3DType.GlobalXY);
            if (!plane1.TransformIntoLocalPlane(ref point1))
                return false;

            // After the origin moves to _point and the plane turns, the helper is rebuilt on the
            // turned axes. Negating point1 and mapping it through the new helper gives where the
            // old origin lands after the turn, and the final Move places the origin there.
            Move(_point);
            RotateX(drot);
            plane1.SetAxisPoints(myAxis[0], myAxis[3], myAxis[2], Plane3DType.GlobalXY);
            point1.SetXYZ(-point1.X, -point1.Y, -point1.Z);
            plane1.TransformIntoGlobalPlane(ref point1);
            Move(point1);

            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Turns the plane about its own Y axis through P0.
        /// </summary>
        public bool RotateY(double drot)
        {
            if (!myMatrixCalculated) return false;
            var obuf = new double[12];
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            RotateCoordinatesInXZAroundYAxis(ref obuf, drot);
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// The angle comes from the point's local x and z: (0, y, 5) gives -90, (-4, y, 0) gives
        /// 180, and (10, y, 10) gives 45. The point is restored to global coordinates before the
        /// resync, as in RotateX.
        /// </summary>
        public bool RotateY(Point3D point1)
        {
            if (!myMatrixCalculated) return false;
            if (!TransformIntoLocalPlane(ref point1))
                return false;
            double dx1 = 0.0;
            double dy1 = 0.0;
            double dz1 = 0.0;
            point1.GetXYZ(ref dx1, ref dy1, ref dz1);
            var obuf = new double[12];
            var drot = 0.0;
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            if (Math.Abs(dx1) < eps) drot = dz1 > 0 ? -90.0 : 90.0;
            else if (Math.Abs(dz1) < eps) drot = dx1 > 0.0 ? 0.0 : 180.0;
            else drot = Math.Atan(dz1 / dx1) * 180.0 / Math.PI;
            RotateCoordinatesInXZAroundYAxis(ref obuf, drot);
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            TransformIntoGlobalPlane(ref point1);
            return (SyncMyPointsWithMyAxis());
        }

        public bool RotateZ(double drot)
        {
            if (!myMatrixCalculated) return false;
            var obuf = new double[12];
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            RotateCoordinatesAroundZAxis(ref obuf, drot);
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// The angle comes from the point's local x and y. With (10, 10, z) it is 45, turning an X
        /// point at (1000,0) to about (707,707), toward the point.
        /// </summary>
        public bool RotateZ(Point3D point1)
        {
            if (!myMatrixCalculated) return false;
            if (!TransformIntoLocalPlane(ref point1))
                return false;
            double dx1 = 0.0;
            double dy1 = 0.0;
            double dz1 = 0.0;
            point1.GetXYZ(ref dx1, ref dy1, ref dz1);
            var obuf = new double[12];
            var drot = 0.0;
            var eps = 0.0000001;
            TransformMyAxisCoordinatesToLocal(ref obuf);
            if (Math.Abs(obuf[11]) < eps) obuf[11] = 1000.0;
            if (Math.Abs(dx1) < eps) drot = dy1 > 0 ? 90.0 : -90.0;
            else if (Math.Abs(dy1) < eps) drot = dx1 > 0 ? 0.0 : 180.0;
            else drot = Math.Atan(dy1 / dx1) * 180.0 / Math.PI;
            RotateCoordinatesAroundZAxis(ref obuf, drot);
            TransformMyAxisCoordinatesToGlobal(ref obuf, true);
            TransformIntoGlobalPlane(ref point1);
            return (SyncMyPointsWithMyAxis());
        }

        /// <summary>
        /// Moves the origin to the X point and turns 180 degrees, so the reversed X axis spans the
        /// same segment back to the old origin. RotateZ also reverses Y; RotateY also reverses Z.
        /// </summary>
        public bool ExchangeXDirection(bool rotateZ)
        {
            if (!myMatrixCalculated) return false;
            Move(myAxis[1]);
            return rotateZ ? RotateZ(180.0) : RotateY(180.0);
        }

        /// <summary>
        /// Same with the Y point: RotateZ also reverses X, and RotateX also reverses Z.
        /// </summary>
        public bool ExchangeYDirection(bool rotateZ)
        {
            if (!myMatrixCalculated) return false;
            Move(myAxis[2]);
            return rotateZ ? RotateZ(180.0) : RotateX(180.0);
        }

        /// <summary>
        /// Same with the Z point: RotateY also reverses X, and RotateX also reverses Y.
        /// </summary>
        public bool ExchangeZDirection(bool rotateY)
        {
            if (!myMatrixCalculated) return false;
            Move(myAxis[3]);
            return rotateY ? RotateY(180.0) : RotateX(180.0);
        }
    }
}
