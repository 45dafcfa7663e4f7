/*
 * Classifies a main and a secondary 3D vector by their dominant axis and sense relative to a
 * reference plane, and builds a normalized construction plane from them. It then reports angles,
 * rotations, section cardinal points and bounding boxes of local coordinate systems in that plane.
 * VectorToPlaneInformation is the base: it projects a vector into the XY, XZ and YZ planes of a
 * plane's local system and gives a length and a 0 to 360 degree angle for each projection.
 * NormalizedVectorToPlaneInformation turns those angles into a direction and a sign by using cone
 * angles. NormalizedConstructionFloor combines this with AreVectorsParallel and the
 * NormalizationType to build the construction plane and store the classifications in fields. The
 * angle, rotation, cardinal-point and bounding-box methods read that shared plane and the stored
 * direction, so their results depend on it having been computed first.
 */
using System;
using System.Collections.Generic;

namespace API_Interface.Geometry
{
    /// <summary>
    /// Holds two vectors, their cone angles, a reference plane and a derived construction plane,
    /// plus the direction results computed from them. Most public methods return false, or an empty
    /// collection, instead of throwing when an input is empty or the plane is not ready.
    /// </summary>
    public class NormalizedInformation3D
    {
        /// <summary>
        /// Plane against which the main vector is first classified. It falls back to the global XY
        /// plane when no usable plane is given.
        /// </summary>
        private Plane3D myReferencePlane;
        /// <summary>
        /// The normalized construction floor. NormalizedConstructionFloor overwrites it when a
        /// constructor or GetNormalizedConstructionPlane passes it by ref.
        /// </summary>
        private Plane3D myConstructionPlane;
        private Point3D myMainVectorStartPoint;
        private Point3D myMainVectorEndPoint;
        private Point3D mySecoVectorStartPoint;
        private Point3D mySecoVectorEndPoint;
        /// <summary>
        /// Cone half-angles in degrees. The Z value widens the windows around 90 and 270 degrees
        /// used for the XZ and YZ angles; the Y value does the same for the XY angle.
        /// </summary>
        private double myMainAlphaZ;
        private double myMainAlphaY;
        private double mySecoAlphaZ;
        private double mySecoAlphaY;
        /// <summary>
        /// Main vector classified against the reference plane. OrientationNo means that
        /// classification has not run, since the classifier never assigns OrientationNo.
        /// </summary>
        private VectorDirection myDirection;
        /// <summary>
        /// Main vector (myMain*) and secondary vector (mySeco*) classified against the finished
        /// construction plane.
        /// </summary>
        private VectorDirection myMainDirection;
        private VectorDirection mySecoDirection;
        private VectorDirectionChange myChange;
        private VectorDirectionChange myMainChange;
        private VectorDirectionChange mySecoChange;
        /// <summary>
        /// Requested normalization type. NormalizedConstructionFloor replaces it with the type it
        /// actually used, so Automatic does not survive a successful run.
        /// </summary>
        private NormalizationType myType;
        /// <summary>
        /// Tolerance used for zero lengths, zero components and equal ratios throughout the class.
        /// </summary>
        private double myEps = 0.0001;

        /// <summary>
        /// Zero-length main and secondary vectors, a 45 degree Z cone, a 0.01 degree Y cone and
        /// SingleVector, with the global XY plane as reference.
        /// </summary>
        public NormalizedInformation3D()
        {
            Initialize(new Point3D(0.0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0), 45.0, 0.01, new Point3D(0.0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0),
                45.0, 0.01, NormalizationType.SingleVector);
        }

        public NormalizedInformation3D(NormalizationType normtype)
        {
            Initialize(new Point3D(0.0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0), 45.0, 0.01, new Point3D(0.0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0),
                    45.0, 0.01, normtype);
        }

        /// <summary>
        /// SetPlane3D keeps a new plane built from a non-empty argument. An empty argument leaves
        /// the global XY reference in place.
        /// </summary>
        public NormalizedInformation3D(Plane3D plane)
        {
            Initialize(new Point3D(0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0), 45.0, 0.01, new Point3D(0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0),
                45, 0.01, NormalizationType.SingleVector);
            if (!SetPlane3D(plane))
                CreateMyReferencePlane();
        }

        public NormalizedInformation3D(Plane3D plane, NormalizationType normtype)
        {
            Initialize(new Point3D(0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0), 45.0, 0.01, new Point3D(0.0, 0.0, 0.0), new Point3D(0.0, 0.0, 0.0),
                45, 0.01, normtype);
            if (!SetPlane3D(plane))
                CreateMyReferencePlane();
        }

        /// <summary>
        /// Computes the construction floor straight into myConstructionPlane and discards the
        /// success flag. A caller learns of failure only through the getters, which still report
        /// OrientationNo if the run stopped before the main vector was classified.
        /// </summary>
        public NormalizedInformation3D(Plane3D referencePlane, Line3D firstline, Line3D secondline,
            double coneAngleZ = 45.0, double coneAngleY = 0.01, double secondConeAngleZ = 45.0, double secondConeAngleY = 0.01,
            NormalizationType normtype = NormalizationType.SingleVector)
        {
            Initialize(firstline.Start, firstline.End, coneAngleZ, coneAngleY,
                    secondline.Start, secondline.End, secondConeAngleZ, secondConeAngleY, normtype);
            if (!SetPlane3D(referencePlane))
                CreateMyReferencePlane();
            bool dummy = NormalizedConstructionFloor(ref myConstructionPlane);
        }

        /// <summary>
        /// Same as the constructor above, but the reference plane stays the global XY plane set by
        /// Initialize.
        /// </summary>
        public NormalizedInformation3D(Line3D firstline, Line3D secondline,
            double coneAngleZ = 45.0, double coneAngleY = 0.01, double secondConeAngleZ = 45.0, double secondConeAngleY = 0.01,
            NormalizationType normtype = NormalizationType.SingleVector)
        {
            Initialize(firstline.Start, firstline.End, coneAngleZ, coneAngleY,
                    secondline.Start, secondline.End, secondConeAngleZ, secondConeAngleY, normtype);
            NormalizedConstructionFloor(ref myConstructionPlane);
        }

        /// <summary>
        /// Resets every plane and direction field, so calling it again discards any earlier
        /// construction-floor result.
        /// </summary>
        private void Initialize(Point3D start, Point3D end, double alphaz, double alphay,
            Point3D start_second, Point3D end_second, double alphaz_second, double alphay_second,
            NormalizationType normtype)
        {
            CreateMyReferencePlane();
            InitConstructionPlane();
            // OrientationNo marks all three direction results as not yet computed.
            myDirection = VectorDirection.OrientationNo;
            myChange = VectorDirectionChange.PositiveDirection;
            myMainVectorStartPoint = start;
            myMainVectorEndPoint = end;
            myMainDirection = VectorDirection.OrientationNo;
            myMainChange = VectorDirectionChange.PositiveDirection;
            mySecoDirection = VectorDirection.OrientationNo;
            mySecoChange = VectorDirectionChange.PositiveDirection;
            mySecoVectorStartPoint = start_second;
            mySecoVectorEndPoint = end_second;
            myMainAlphaZ = alphaz;
            myMainAlphaY = alphay;
            mySecoAlphaZ = alphaz_second;
            mySecoAlphaY = alphay_second;
            myType = normtype;
        }

        public void SetNormalizationType(NormalizationType normtype)
        {
            myType = normtype;
        }

        public NormalizationType GetNormalizationType()
        {
            return myType;
        }

        public bool SetPlane3D(Plane3D plane)
        {
            // An empty plane is rejected and the current reference plane is left as it was.
            if (plane.IsEmpty())
                return false;
            myReferencePlane = new Plane3D(plane);
            return true;
        }

        private void CreateMyReferencePlane()
        {
            myReferencePlane = new Plane3D(new Point3D(0.0, 0.0, 0.0), new Point3D(1000.0, 0.0, 0.0),
                new Point3D(0.0, 1000.0, 0.0), Plane3DType.GlobalXY);
        }

        private void InitConstructionPlane()
        {
            myConstructionPlane = new Plane3D(new Point3D(0.0, 0.0, 0.0), new Point3D(1000.0, 0.0, 0.0),
                new Point3D(0.0, 1000.0, 0.0));
        }

        /// <summary>
        /// The main-vector setters build new points from the coordinates and reject empty points,
        /// leaving the old value unchanged on false.
        /// </summary>
        public bool SetStartPointOfVector(Point3D point)
        {
            if (point.IsEmpty())
                return false;
            myMainVectorStartPoint = new Point3D(point.X, point.Y, point.Z);
            return true;
        }

        public bool SetEndPointOfVector(Point3D point)
        {
            if (point.IsEmpty())
                return false;
            myMainVectorEndPoint = new Point3D(point.X, point.Y, point.Z);
            return true;
        }

        public bool SetVector(Line3D line)
        {
            if (line.IsEmpty())
                return false;
            myMainVectorStartPoint = new Point3D(line.Start.X, line.Start.Y, line.Start.Z);
            myMainVectorEndPoint = new Point3D(line.End.X, line.End.Y, line.End.Z);
            return true;
        }

        /// <summary>
        /// Accepts 0 to 89.9 degrees inclusive. At 90 degrees the windows around 90 and 270 would
        /// together cover the whole circle, so every vector would match the first window tested.
        /// </summary>
        public bool SetConeAngleY(double angle)
        {
            if (angle < 0.0 || angle > 89.9)
                return false;
            myMainAlphaY = angle;
            return true;
        }

        public bool SetConeAngleZ(double angle)
        {
            if (angle < 0.0 || angle > 89.9)
                return false;
            myMainAlphaZ = angle;
            return true;
        }

        /// <summary>
        /// Copies the chosen vector's end points and delegates. A null plane means the reference
        /// plane is used.
        /// </summary>
        public bool VectorToPlaneInformation(ref List<double> length, ref List<double> angle, Plane3D plane = null, bool useSecoVector = false)
        {
            Point3D p1, p2;
            if (useSecoVector)
            {
                p1 = new Point3D(mySecoVectorStartPoint.X, mySecoVectorStartPoint.Y, mySecoVectorStartPoint.Z);
                p2 = new Point3D(mySecoVectorEndPoint.X, mySecoVectorEndPoint.Y, mySecoVectorEndPoint.Z);
            }
            else
            {
                p1 = new Point3D(myMainVectorStartPoint.X, myMainVectorStartPoint.Y, myMainVectorStartPoint.Z);
                p2 = new Point3D(myMainVectorEndPoint.X, myMainVectorEndPoint.Y, myMainVectorEndPoint.Z);
            }
            return VectorToPlaneInformation(p1, p2, ref length, ref angle, plane);
        }

        /// <summary>
        /// Returns a 0 to 360 degree direction of p1 to p2 in the construction plane's XY, or
        /// -0.0001 when that plane is empty. The points are first ordered so the XY angle falls in
        /// the upper half. That angle is then lifted by 180 when the lower point lies further below
        /// the local X axis than the upper point lies from it.
        /// </summary>
        public double GetAngleInConstructionPlane(Point3D p1, Point3D p2)
        {
            if (myConstructionPlane.IsEmpty())
                return -0.0001;
            Point3D p11 = new Point3D(p1.X, p1.Y, p1.Z);
            Point3D p21 = new Point3D(p2.X, p2.Y, p2.Z);
            myConstructionPlane.TransformIntoLocalPlane(ref p11);
            myConstructionPlane.TransformIntoLocalPlane(ref p21);
            bool change = false;
            bool parallel = false;
            Point3D p12 = p11;
            Point3D p22 = p21;
            double _eps = 0.001;
            // Orders the pair so the second point has the larger local Y. When the Y values agree
            // within 0.001, the second point is the one with the larger X.
            if (Math.Abs(p21.Y - p11.Y) < _eps)
            {
                parallel = true;
                if (p21.X < p11.X)
                    change = true;
            }
            else
            {
                if (p21.Y < p11.Y)
                    change = true;
            }
            if (change)
            {
                p12 = p21;
                p22 = p11;
            }
            int sol = 1;
            // Example: local points (0,-3) and (1,-1) need no swap. The lower point's Y of -3 is
            // larger in size than 1, so sol becomes 2; the angle of (1,2) is about 63.43, and
            // 243.43 is returned.
            if (parallel == false && p12.Y < 0.0 && Math.Abs(p12.Y) > Math.Abs(p22.Y))
                sol = 2;
            // The angle is measured on the global points in the chosen order, because
            // VectorToPlaneInformation does its own local transform.
            if (!change)
            {
                p11 = p1;
                p21 = p2;
            }
            else
            {
                p11 = p2;
                p21 = p1;
            }
            List<double> length = new List<double>(3);
            List<double> angle = new List<double>(3);
            VectorToPlaneInformation(p11, p21, ref length, ref angle, myConstructionPlane);
            if (sol == 1)
                return angle[0];
            else
                return angle[0] + 180;
        }

        /// <summary>
        /// Returns the rotation, in degrees from 0 to below 360, of the direction p1 to p3 about
        /// the axis p1 to p2, measured in the construction plane, or -0.0001 when that plane is
        /// empty. The result is taken from the YZ angle of p1 to p3 and mapped so that an angle of
        /// 90 gives 0.
        /// </summary>
        public double GetRotationInConstructionPlane(Point3D p1, Point3D p2, Point3D p3)
        {
            double rotation = -0.0001;
            if (myConstructionPlane.IsEmpty()) return rotation;
            Point3D pp1 = new Point3D(p1);
            Point3D pp2 = new Point3D(p2);
            Point3D pp3 = new Point3D(p3);
            myConstructionPlane.TransformIntoLocalPlane(ref pp1);
            myConstructionPlane.TransformIntoLocalPlane(ref pp2);
            myConstructionPlane.TransformIntoLocalPlane(ref pp3);
            double tol = 0.0001;
            // Expresses p2 and p3 as offsets from p1 in local coordinates. pp2 then holds the
            // local direction of the axis, whose Y sign picks the branch below.
            double n1 = pp2.X - pp1.X;
            double n2 = pp2.Y - pp1.Y;
            double n3 = pp2.Z - pp1.Z;
            pp2.SetXYZ(n1, n2, n3); //translate reference line p1->p2 in local to origin direction "East"
            n1 = pp3.X - pp1.X;
            n2 = pp3.Y - pp1.Y;
            n3 = pp3.Z - pp1.Z;
            pp3.SetXYZ(n1, n2, n3); //translate p3 in local in the same way
            pp1.SetXYZ(0.0, 0.0, 0.0);
            myConstructionPlane.TransformIntoGlobalPlane(ref pp1);
            myConstructionPlane.TransformIntoGlobalPlane(ref pp3);
            List<double> length = new List<double>(3);
            List<double> angle = new List<double>(3);
            // When the axis runs along the local X axis, the YZ angle of p1 to p3 in the unrotated
            // construction plane is used directly.
            if (Math.Abs(pp2.Y) < tol)
            {
                pp1.SetXYZ(p1.X, p1.Y, p1.Z);
                pp3.SetXYZ(p3.X, p3.Y, p3.Z);
                VectorToPlaneInformation(pp1, pp3, ref length, ref angle, myConstructionPlane);
                // Maps a YZ angle a to 90 - a, or to 450 - a when a passes 89.999. Example: a = 0
                // gives 90, and a = 90 gives 360, which the wrap below turns into 0.
                if (angle[2] > 89.999)
                    rotation = 360.0 - angle[2] + 90.0;
                else
                    rotation = 90.0 - angle[2];
            }
            else
            {
                pp3.SetXYZ(p3.X, p3.Y, p3.Z);
                // For an axis pointing to negative local Y, the ends are swapped. p3 is shifted by
                // p2 - p1 so that it keeps the same offset from the new start point.
                if (pp2.Y < -tol)
                {
                    n1 = p2.X - p1.X;
                    n2 = p2.Y - p1.Y;
                    n3 = p2.Z - p1.Z;
                    pp3.SetXYZ(p3.X + n1, p3.Y + n2, p3.Z + n3);
                    pp1.SetXYZ(p2.X, p2.Y, p2.Z);
                    pp2.SetXYZ(p1.X, p1.Y, p1.Z);
                }
                else
                {
                    pp1.SetXYZ(p1.X, p1.Y, p1.Z);
                    pp2.SetXYZ(p2.X, p2.Y, p2.Z);
                }
                // Turns the construction plane about Z by the axis angle so its X axis follows p1
                // to p2, measures there, and turns it back afterwards. This shared plane is
                // modified in place for the duration of the measurement.
                double alpha = GetAngleInConstructionPlane(p1, p2);
                myConstructionPlane.RotateZ(alpha);
                VectorToPlaneInformation(pp1, pp3, ref length, ref angle, myConstructionPlane);
                if (angle[2] > 90.001)
                    rotation = 360.0 - angle[2] + 90.0;
                else
                    rotation = 90.0 - angle[2];
                myConstructionPlane.RotateZ(-alpha);
            }
            // Wraps values of 360 to 0 and clamps negative values to 0, so the result stays in the
            // range 0 to below 360.
            if (rotation > 359.9999)
                rotation -= 360;
            if (rotation < 0.0)
                rotation = 0.0;
            return rotation;
        }

        /// <summary>
        /// Transforms both points into the local system of the given plane, or of the reference
        /// plane when it is null. It then fills length and angle with three entries, one each for
        /// the XY, XZ and YZ projections. Each angle runs counterclockwise from the first axis of
        /// the pair. On a false return the lists are left untouched, because they are cleared only
        /// after both transforms succeed.
        /// </summary>
        public bool VectorToPlaneInformation(Point3D p1, Point3D p2, ref List<double> length, ref List<double> angle, Plane3D plane = null)
        {
            Plane3D pl = myReferencePlane;
            if (plane != null)
                pl = plane;
            if (pl.IsEmpty()) return false;
            Point3D ptemp1 = new Point3D(p1);
            Point3D ptemp2 = new Point3D(p2);
            if (!pl.TransformIntoLocalPlane(ref ptemp1)) return false;
            if (!pl.TransformIntoLocalPlane(ref ptemp2)) return false;
            // Index 0 is the XY projection, 1 is XZ and 2 is YZ. The classifier and the angle and
            // rotation methods depend on this order.
            List<Point2D> orVector = new List<Point2D>(3);
            List<Point2D> seVector = new List<Point2D>(3);
            orVector.Add(new Point2D(ptemp1.X, ptemp1.Y));
            seVector.Add(new Point2D(ptemp2.X, ptemp2.Y));
            orVector.Add(new Point2D(ptemp1.X, ptemp1.Z));
            seVector.Add(new Point2D(ptemp2.X, ptemp2.Z));
            orVector.Add(new Point2D(ptemp1.Y, ptemp1.Z));
            seVector.Add(new Point2D(ptemp2.Y, ptemp2.Z));
            double n_x1 = 0.0;
            double n_y1 = 0.0;
            double n_x2 = 0.0;
            double n_y2 = 0.0;
            length.Clear();
            angle.Clear();
            for (int i = 0; i < 3; ++i)
            {
                length.Add(0.0);
                angle.Add(0.0);
                n_x1 = orVector[i].X;
                n_y1 = orVector[i].Y;
                n_x2 = seVector[i].X;
                n_y2 = seVector[i].Y;
                length[i] = Math.Sqrt(((n_x1 - n_x2) * (n_x1 - n_x2)) + ((n_y1 - n_y2) * (n_y1 - n_y2)));
                // A projection shorter than myEps counts as a point, with length 0 and angle 0.
                // For example, a purely vertical vector gets 0 for its XY angle.
                if (Math.Abs(length[i]) < myEps)
                {
                    length[i] = 0.0;
                    angle[i] = 0.0;
                }
                else
                {
                    double diff_y = n_y2 - n_y1;
                    double diff_x = n_x2 - n_x1;
                    // A projection along the first axis gives exactly 0 or 180, so the arcsine
                    // below is not needed for it.
                    if (Math.Abs(diff_y) < myEps)
                    {
                        if (diff_x < 0.0)
                            angle[i] = 180.0;
                        else
                            angle[i] = 0.0;
                    }
                    else
                    {
                        // The arcsine of |dy|/length gives 0 to 90 degrees, and the signs of dx
                        // and dy then move it into its quadrant. Example: dx = -1 and dy = 1 give
                        // asin(0.707) = 45, and 180 - 45 = 135.
                        double sinus = Math.Abs(diff_y) / length[i];
                        double arcsinus = Math.Asin(sinus);
                        angle[i] = arcsinus * 180.0 / Math.PI;
                        if ((diff_x < -myEps) && (diff_y < -myEps))
                            angle[i] = 180.0 + angle[i];
                        else if (diff_x < -myEps)
                            angle[i] = 180.0 - angle[i];
                        else if (diff_y < -myEps)
                            angle[i] = 360.0 - angle[i];
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Classifies p1 to p2 in the given plane. Z wins when the XZ and YZ angles both lie within
        /// alphaZ of 90 (positive) or of 270 (negative). Failing that, Y wins when the XY angle
        /// lies within alphaY of 90 or 270. Otherwise the result is X, negative for XY angles from
        /// 90 to 270. Example: (0,0,1) has XZ and YZ angles of 90, so it is positive Z; (-1,0,0)
        /// has an XY angle of 180, so it is negative X.
        /// </summary>
        public bool NormalizedVectorToPlaneInformation(ref VectorDirection dir, ref VectorDirectionChange chn, Plane3D plane,
            Point3D p1, Point3D p2, double alphaZ, double alphaY)
        {
            List<double> length = new List<double>();
            List<double> angle = new List<double>();
            if (!VectorToPlaneInformation(p1, p2, ref length, ref angle, plane))
                return false;
            // Both vertical projections must agree, so a vector tilted strongly in only one of
            // them does not count as Z.
            if (((angle[1] >= (90.0 - alphaZ)) && (angle[1] <= (90.0 + alphaZ))) &&
                ((angle[2] >= (90.0 - alphaZ)) && (angle[2] <= (90.0 + alphaZ))))
            {
                dir = VectorDirection.OrientationInZ;
                chn = VectorDirectionChange.PositiveDirection;
            }
            else if (((angle[1] >= (270.0 - alphaZ)) && (angle[1] <= (270.0 + alphaZ))) &&
                ((angle[2] >= (270.0 - alphaZ)) && (angle[2] <= (270.0 + alphaZ))))
            {
                dir = VectorDirection.OrientationInZ;
                chn = VectorDirectionChange.NegativeDirection;
            }
            else if ((angle[0] >= (90.0 - alphaY)) && (angle[0] <= (90.0 + alphaY)))
            {
                dir = VectorDirection.OrientationInY;
                chn = VectorDirectionChange.PositiveDirection;
            }
            else if ((angle[0] >= (270.0 - alphaY)) && (angle[0] <= (270.0 + alphaY)))
            {
                dir = VectorDirection.OrientationInY;
                chn = VectorDirectionChange.NegativeDirection;
            }
            else
            {
                // The X sense is taken from the XY angle alone. The boundaries 90 and 270 count as
                // negative here but can only be reached when the Y cone is very small.
                if ((angle[0] >= 90.0) && (angle[0] <= 270.0))
                {
                    dir = VectorDirection.OrientationInX;
                    chn = VectorDirectionChange.NegativeDirection;
                }
                else
                {
                    dir = VectorDirection.OrientationInX;
                    chn = VectorDirectionChange.PositiveDirection;
                }
            }
            return true;
        }

        /// <summary>
        /// Picks the main or the secondary vector together with its own cone angles. A null plane
        /// means the reference plane.
        /// </summary>
        private bool NormalizedVectorToPlaneInformation(ref VectorDirection dir, ref VectorDirectionChange chn, Plane3D plane = null, bool useSecoVector = false)
        {
            double alphaz = myMainAlphaZ;
            double alphay = myMainAlphaY;
            Point3D p1 = myMainVectorStartPoint;
            Point3D p2 = myMainVectorEndPoint;
            if (useSecoVector)
            {
                alphaz = mySecoAlphaZ;
                alphay = mySecoAlphaY;
                p1 = mySecoVectorStartPoint;
                p2 = mySecoVectorEndPoint;
            }
            return NormalizedVectorToPlaneInformation(ref dir, ref chn, plane, p1, p2, alphaz, alphay);
        }

        /// <summary>
        /// Same 0 to 89.9 degree range as the main cone angles.
        /// </summary>
        public bool SetSecondaryConeAngleY(double angle)
        {
            if (angle < 0.0 || angle > 89.9)
                return false;
            mySecoAlphaY = angle;
            return true;
        }

        public bool SetSecondaryConeAngleZ(double angle)
        {
            if (angle < 0.0 || angle > 89.9)
                return false;
            mySecoAlphaZ = angle;
            return true;
        }

        /// <summary>
        /// The secondary setters store the argument itself instead of building a new point from its
        /// coordinates.
        /// </summary>
        public bool SetStartPointOfSecondaryVector(Point3D point)
        {
            if (point.IsEmpty())
                return false;
            mySecoVectorStartPoint = point;
            return true;
        }

        public bool SetEndPointOfSecondaryVector(Point3D point)
        {
            if (point.IsEmpty())
                return false;
            mySecoVectorEndPoint = point;
            return true;
        }

        public bool SetSecondaryVector(Line3D vec)
        {
            if (vec.IsEmpty())
                return false;
            mySecoVectorStartPoint = vec.Start;
            mySecoVectorEndPoint = vec.End;
            return true;
        }

        /// <summary>
        /// Compares the direction vectors, end minus start, of the main and secondary vectors. It
        /// returns -1 or -2 when the main or the secondary vector has zero length, -3 when both
        /// components match within myEps, 1 when they are parallel, and 0 otherwise. The ratio test
        /// accepts opposite directions as well, since (-2,0,0) against (1,0,0) gives the single
        /// ratio -2 and so returns 1.
        /// </summary>
        public int AreVectorsParallel()
        {
            double p1x = 0.0, p1y = 0.0, p1z = 0.0, p2x = 0.0, p2y = 0.0, p2z = 0.0, eps = myEps;
            double vec1_1_x = 0.0, vec1_1_y = 0.0, vec1_1_z = 0.0, vec1_2_x = 0.0, vec1_2_y = 0.0, vec1_2_z = 0.0;
            myMainVectorStartPoint.GetXYZ(ref vec1_1_x, ref vec1_1_y, ref vec1_1_z);
            myMainVectorEndPoint.GetXYZ(ref vec1_2_x, ref vec1_2_y, ref vec1_2_z);
            p1x = vec1_2_x - vec1_1_x;
            p1y = vec1_2_y - vec1_1_y;
            p1z = vec1_2_z - vec1_1_z;

            if (Math.Abs(p1x) < eps && Math.Abs(p1y) < eps && Math.Abs(p1z) < eps)
                return -1;

            double vec2_1_x = 0.0, vec2_1_y = 0.0, vec2_1_z = 0.0, vec2_2_x = 0.0, vec2_2_y = 0.0, vec2_2_z = 0.0;
            mySecoVectorStartPoint.GetXYZ(ref vec2_1_x, ref vec2_1_y, ref vec2_1_z);
            mySecoVectorEndPoint.GetXYZ(ref vec2_2_x, ref vec2_2_y, ref vec2_2_z);
            p2x = vec2_2_x - vec2_1_x;
            p2y = vec2_2_y - vec2_1_y;
            p2z = vec2_2_z - vec2_1_z;

            if (Math.Abs(p2x) < eps && Math.Abs(p2y) < eps && Math.Abs(p2z) < eps)
                return -2;
            if (Math.Abs(p1x - p2x) < eps && Math.Abs(p1y - p2y) < eps && Math.Abs(p1z - p2z) < eps)
                return -3;

            double tp1x = Math.Abs(p1x);
            double tp1y = Math.Abs(p1y);
            double tp1z = Math.Abs(p1z);
            double tp2x = Math.Abs(p2x);
            double tp2y = Math.Abs(p2y);
            double tp2z = Math.Abs(p2z);
            // A component that is zero in one vector and not in the other rules out parallelism at
            // once, which also keeps the ratio test from dividing by a zero component.
            if ((tp1x > eps && tp2x < eps) || (tp1x < eps && tp2x > eps))
                return 0;
            if ((tp1y > eps && tp2y < eps) || (tp1y < eps && tp2y > eps))
                return 0;
            if ((tp1z > eps && tp2z < eps) || (tp1z < eps && tp2z > eps))
                return 0;

            // Sentinel marking an axis whose secondary component is zero, so no ratio exists for
            // that axis.
            double big = -1.4121953e+07;
            double tp1 = big;
            double tp2 = big;
            double tp3 = big;
            if (tp2x > eps)
                tp1 = p1x / p2x;
            if (tp2y > eps)
                tp2 = p1y / p2y;
            if (tp2z > eps)
                tp3 = p1z / p2z;

            // Only the ratios that exist are compared, and one ratio or none counts as parallel.
            // Example: (2,4,0) against (1,2,0) gives ratios 2 and 2 with z missing, so 1; against
            // (1,3,0) the ratios 2 and 1.333 differ, so 0.
            if (tp1 == big)
            {
                if (tp2 == big)
                    return 1;
                else if (tp3 == big)
                    return 1;
                else if (Math.Abs(tp2 - tp3) < eps)
                    return 1;
                else
                    return 0;
            }
            else if (tp2 == big)
            {
                if (tp3 == big)
                    return 1;
                else if (Math.Abs(tp1 - tp3) < eps)
                    return 1;
                else
                    return 0;
            }
            else if (tp3 == big)
            {
                if (tp2 == big)
                    return 1;
                else if (Math.Abs(tp1 - tp2) < eps)
                    return 1;
                else
                    return 0;
            }
            else if (Math.Abs(tp1 - tp2) > eps || Math.Abs(tp2 - tp3) > eps)
                return 0;
            return 1;
        }

        /// <summary>
        /// Computes the construction plane only when the stored one is empty, and otherwise returns
        /// the stored plane object as it is.
        /// </summary>
        public Plane3D GetNormalizedConstructionPlane()
        {
            if (myConstructionPlane.IsEmpty())
                GetNormalizedConstructionPlane(ref myConstructionPlane);
            return myConstructionPlane;
        }

        /// <summary>
        /// Always runs the full construction on the plane passed in, and so also rewrites myType
        /// and all stored direction fields.
        /// </summary>
        public bool GetNormalizedConstructionPlane(ref Plane3D confloor)
        {
            return NormalizedConstructionFloor(ref confloor);
        }

        /// <summary>
        /// Uses the same ordering as GetAngleInConstructionPlane and returns true exactly where
        /// that method would add 180 degrees. That is the case when the lower point of the pair
        /// lies further below the plane's X axis than the upper point lies from it.
        /// </summary>
        private bool IsAxisInNegativeY(Plane3D plane, Point3D p1, Point3D p2)
        {
            Point3D pp1 = new Point3D(p1);
            Point3D pp2 = new Point3D(p2);
            plane.TransformIntoLocalPlane(ref pp1);
            plane.TransformIntoLocalPlane(ref pp2);
            Point3D p12 = new Point3D(pp1);
            Point3D p22 = new Point3D(pp2);
            bool change = false;
            bool parallel = false;
            double _eps = 0.001;
            if (Math.Abs(pp2.Y - pp1.Y) < _eps)
            {
                parallel = true;
                if (pp2.X < pp1.X)
                    change = true;
            }
            else
            {
                if (pp2.Y < pp1.Y)
                    change = true;
            }
            if (change)
            {
                p12 = pp2;
                p22 = pp1;
            }
            if (parallel == false && p12.Y < 0.0 && Math.Abs(p12.Y) > Math.Abs(p22.Y))
                return true;
            return false;
        }

        /// <summary>
        /// Moves the plane to a copy of its P1 point and turns it 180 degrees about Z or about Y,
        /// depending on rotateZ. It returns false if the move fails.
        /// </summary>
        private bool ChangeXDirectionOfPlane(ref Plane3D plane, bool rotateZ)
        {
            if (plane.Move(new Point3D(plane.P1())))
            {
                if (rotateZ)
                    return plane.RotateZ(180.0);
                else
                    return plane.RotateY(180.0);
            }
            else
                return false;
        }

        /// <summary>
        /// Builds the construction floor from the main vector, oriented positively, and a second
        /// direction. The second direction is the secondary vector translated onto the main start
        /// point, or a perpendicular point built in the reference plane when no usable second
        /// direction exists. It then stores the resulting type and classifies both vectors against
        /// the new floor. Any false return leaves confloor and the fields as far as they had been
        /// updated.
        /// </summary>
        private bool NormalizedConstructionFloor(ref Plane3D confloor)
        {
            // An empty target is seeded with the reference plane's axis points before anything
            // else is computed.
            if (confloor.IsEmpty())
            {
                confloor.SetAxisPoint1(myReferencePlane.P0());
                confloor.SetAxisPoint2(myReferencePlane.P1());
                confloor.SetAxisPoint3(myReferencePlane.P2());
            }

            int sol = -1;
            NormalizationType solution = myType;

            // A nonzero result covers both degenerate cases: a zero-length vector (-1, -2) and an
            // identical or parallel pair (-3, 1). None of these gives a usable second direction,
            // so TwoVectors is refused here. SingleVector needs no second direction.
            if (AreVectorsParallel() != 0)
            {
                if (solution != NormalizationType.SingleVector &&
                   solution != NormalizationType.TwoParallelVectors &&
                   solution != NormalizationType.TwoInLineVectors &&
                   solution != NormalizationType.Automatic)
                    return false;
                else
                {
                    sol = -2;
                    solution = NormalizationType.SingleVector;
                }
            }
            else
            {
                if (solution == NormalizationType.TwoParallelVectors ||
                    solution == NormalizationType.TwoInLineVectors)
                    return false;
                if (solution == NormalizationType.Automatic)
                    solution = NormalizationType.TwoVectors;
            }

            if (myReferencePlane.IsEmpty())
                return false;
            // Classifies the main vector against the reference plane into myDirection and
            // myChange, which the later steps and the public getters read.
            if (!NormalizedVectorToPlaneInformation(ref myDirection, ref myChange))
                return false;

            Point3D p = myMainVectorStartPoint;
            Point3D q = myMainVectorEndPoint;
            // Swaps the ends of a negatively classified main vector, so p to q always points in
            // the positive sense of its axis.
            if (myChange == VectorDirectionChange.NegativeDirection)
            {
                p = myMainVectorEndPoint;
                q = myMainVectorStartPoint;
            }
            Point3D quadrant0 = mySecoVectorStartPoint;
            Point3D quadrant1 = mySecoVectorEndPoint;
            // quadrant0 becomes the secondary end with the smaller sum of distances to p and q,
            // and a tie keeps the start. Example: with p=(0,0,0), q=(10,0,0), start (20,5,0) and
            // end (0,5,0), the sums are 31.8 and 16.18, so quadrant0 is (0,5,0).
            double dis0 = p.GetDistance(quadrant0) + q.GetDistance(quadrant0);
            double dis1 = p.GetDistance(quadrant1) + q.GetDistance(quadrant1);
            if (dis0 > dis1)
            {
                quadrant0 = mySecoVectorEndPoint;
                quadrant1 = mySecoVectorStartPoint;
            }
            // Shifts the secondary vector so quadrant0 lands on p. fakequ1 is then p + (quadrant1
            // - quadrant0), which gives the plane its second direction.
            double vec_x = quadrant0.X - p.X;
            double vec_y = quadrant0.Y - p.Y;
            double vec_z = quadrant0.Z - p.Z;
            Point3D fakequ1 = new Point3D(quadrant1.X - vec_x, quadrant1.Y - vec_y, quadrant1.Z - vec_z);
            if (sol == -2) // fake second Vector from plane search
            {
                // Without a second direction, the third point is made in the reference plane's
                // local system. It is either a perpendicular point from p and q at -1000, or a
                // point 1000 units along local Y from p when quadrant0 has no X or Y offset from
                // p.
                List<Point3D> lp = new List<Point3D>();
                lp.Add(new Point3D(p));
                lp.Add(new Point3D(q));
                myReferencePlane.TransformIntoLocalPlane(ref lp);
                if (Math.Abs(vec_x) > myEps || Math.Abs(vec_y) > myEps)
                {
                    Point2D pp = new Point2D(lp[0].X, lp[0].Y);
                    Point2D qq = new Point2D(lp[1].X, lp[1].Y);
                    Point2D newpoint = new Point2D();
                    if (!qq.Perpendicular(pp, ref newpoint, -1000.0))
                        return false;
                    fakequ1.SetXYZ(newpoint.X, newpoint.Y, lp[0].Z);
                }
                else
                {
                    fakequ1.SetXYZ(lp[0].X, lp[0].Y + 1000.0, lp[0].Z);
                }
                myReferencePlane.TransformIntoGlobalPlane(ref fakequ1);
            }

            // The floor candidate has its origin at p, its first axis towards q, and its third
            // point at fakequ1.
            Plane3D temp = new Plane3D(p, q, fakequ1);
            if (!temp.CalculateMatrix(Plane3DType.GlobalXY))
                return false;
            // After the plane is built, quadrant0 is tested for lying on its X axis. If it does
            // not, the vectors are parallel but offset (2). If it does, they are in line (3). The
            // numbers are compared with the type asked for, (int)myType, so they must match the
            // enum values of TwoParallelVectors and TwoInLineVectors. SingleVector asks for no
            // second vector, so it is not tested and keeps -2.
            if (sol == -2 && myType != NormalizationType.SingleVector)
            {
                Point3D localQuadrant0 = new Point3D(quadrant0);
                temp.TransformIntoLocalPlane(ref localQuadrant0);
                if (Math.Abs(localQuadrant0.Y) > myEps || Math.Abs(localQuadrant0.Z) > myEps)
                    sol = 2;
                else
                    sol = 3;
                if ((myType != NormalizationType.Automatic) && ((int)myType != sol))
                    return false;
            }
            // Taken before any later rotation of temp, these points give the axis points of the
            // final floor.
            List<Point3D> points = temp.GetPoints();
            // Vertical main vectors and in-line pairs keep temp's points unchanged.
            if (myDirection != VectorDirection.OrientationInZ && sol != 3)
            {
                // For SingleVector, and for parallel pairs, which were turned into SingleVector
                // above, the third point is rebuilt perpendicular to the main vector in
                // reference-local XY at the height of the first point.
                if (solution == NormalizationType.SingleVector)
                {
                    myReferencePlane.TransformIntoLocalPlane(ref points);
                    Point2D pp = new Point2D(points[0].X, points[0].Y);
                    Point2D qq = new Point2D(points[1].X, points[1].Y);
                    Point2D newpoint = new Point2D();
                    if (!qq.Perpendicular(pp, ref newpoint, -1000.0))
                        return false;
                    points[2].SetXYZ(newpoint.X, newpoint.Y, points[0].Z);
                    // For offset parallel pairs the third point is placed on the side where
                    // quadrant0 lies. A quadrant0 lying on the reference X axis gives no side and
                    // fails.
                    if (sol == 2)
                    {
                        double xx = quadrant0.X;
                        double yy = quadrant0.Y;
                        double zz = quadrant0.Z;
                        myReferencePlane.TransformIntoLocalPlane(ref xx, ref yy, ref zz);
                        if (Math.Abs(yy) < myEps) return false;
                        if (yy < 0.0)
                        {
                            // When quadrant0 lies at negative reference Y, the first two points
                            // are swapped and the perpendicular is taken the other way, with its
                            // height taken from the new first point.
                            points[0].Swap(ref points, 1);
                            if (!pp.Perpendicular(qq, ref newpoint, -1000.0))
                                return false;
                            points[2].SetXYZ(newpoint.X, newpoint.Y, points[1].Z);
                        }
                    }
                    myReferencePlane.TransformIntoGlobalPlane(ref points);
                }
                else
                {
                    // For TwoVectors, temp is turned 180 degrees about X when its fourth point
                    // lies lower than its origin. It is then flipped about Z when the secondary
                    // vector lies mainly on the negative Y side.
                    double value = points[3].Z - points[0].Z;
                    if (Math.Abs(value) >= myEps && value < 0.0)
                    {
                        temp.RotateX(180.0);
                    }
                    if (IsAxisInNegativeY(temp, quadrant0, quadrant1))
                    {
                        if (!ChangeXDirectionOfPlane(ref temp, true))
                            return false;
                    }
                }
            }
            // Writes back the type actually used: 2 or 3 as decided for parallel pairs, otherwise
            // the resolved solution. A later call therefore sees no Automatic.
            if (sol > 0)
                myType = (NormalizationType)sol;
            else
                myType = solution;
            confloor.SetAxisPoint1(points[0]);
            confloor.SetAxisPoint2(points[1]);
            confloor.SetAxisPoint3(points[2]);
            if (!confloor.CalculateMatrix(Plane3DType.GlobalXY))
                return false;
            // Classifies both vectors again against the finished floor. These are the results read
            // through FirstAndConstructionPlane and the secondary selection.
            if (!NormalizedVectorToPlaneInformation(ref myMainDirection, ref myMainChange, confloor))
                return false;
            if (!NormalizedVectorToPlaneInformation(ref mySecoDirection, ref mySecoChange, confloor, true))
                return false;
            return true;
        }

        /// <summary>
        /// Reports the main vector's direction against the reference plane, or false if that
        /// classification has not run.
        /// </summary>
        public bool GetConstructionFloorInformation(ref VectorDirection dir, ref VectorDirectionChange chn)
        {
            if (myDirection == VectorDirection.OrientationNo)
                return false;
            dir = myDirection;
            chn = myChange;
            return true;
        }

        /// <summary>
        /// FirstAndReferencePlane and FirstAndConstructionPlane select the main vector's results.
        /// Any other value selects the secondary vector against the construction plane.
        /// </summary>
        public VectorDirection GetVectorDirection(VectorSelectionType select = VectorSelectionType.FirstAndReferencePlane)
        {
            if (select == VectorSelectionType.FirstAndReferencePlane)
                return myDirection;
            else if (select == VectorSelectionType.FirstAndConstructionPlane)
                return myMainDirection;
            else
                return mySecoDirection;
        }

        public VectorDirectionChange GetVectorDirectionChange(VectorSelectionType select = VectorSelectionType.FirstAndReferencePlane)
        {
            if (select == VectorSelectionType.FirstAndReferencePlane)
                return myChange;
            else if (select == VectorSelectionType.FirstAndConstructionPlane)
                return myMainChange;
            else
                return mySecoChange;
        }

        /// <summary>
        /// Classifies an arbitrary vector with this object's main cone angles on a shallow copy.
        /// The copy's setters assign new point objects, so this instance's main vector is left
        /// unchanged. An empty point is silently ignored and the copy keeps the stored point.
        /// </summary>
        public bool VectorToFloorInformation(Point3D startpoint, Point3D endpoint, ref VectorDirection dir, ref VectorDirectionChange chn, Plane3D plane = null)
        {
            NormalizedInformation3D temp = this.MemberwiseClone() as NormalizedInformation3D;
            temp.SetStartPointOfVector(startpoint);
            temp.SetEndPointOfVector(endpoint);
            return temp.NormalizedVectorToPlaneInformation(ref dir, ref chn, plane);
        }

        /// <summary>
        /// For a 4-point system, p1 to p2 gives the axis and p4 the rotation reference. It returns
        /// the XY angle of the positively oriented axis in the construction plane, and the angle of
        /// p1 to p4 in a vertical plane perpendicular to that axis. A vertical axis, or a floor
        /// that is not yet computed, gives false.
        /// </summary>
        public bool LocationInNormalizedConstructionFloor(List<Point3D> CoordinateSystem, ref VectorDirection dir, ref VectorDirectionChange chn, ref double angle, ref double rotation)
        {
            if (CoordinateSystem.Count != 4)
                return false;
            if (myConstructionPlane.IsEmpty())
                return false;
            if (myDirection == VectorDirection.OrientationNo)
                return false;

            Point3D p1 = new Point3D(CoordinateSystem[0].X, CoordinateSystem[0].Y, CoordinateSystem[0].Z);
            Point3D p2 = new Point3D(CoordinateSystem[1].X, CoordinateSystem[1].Y, CoordinateSystem[1].Z);
            Point3D p3 = new Point3D(CoordinateSystem[2].X, CoordinateSystem[2].Y, CoordinateSystem[2].Z);
            Point3D p4 = new Point3D(CoordinateSystem[3].X, CoordinateSystem[3].Y, CoordinateSystem[3].Z);

            // direction and angle in construction plane
            NormalizedInformation3D temp1 = new NormalizedInformation3D(myConstructionPlane);
            // A Y cone of 89.9 makes every XY angle except those within 0.1 of 0 or 180 count as
            // Y, so only Z or the sense is really tested.
            temp1.SetConeAngleY(89.9);
            if (!temp1.VectorToFloorInformation(p1, p2, ref dir, ref chn)) return false;
            if (dir == VectorDirection.OrientationInZ) return false;
            // The axis is oriented positively before measuring, so the reported angle does not
            // depend on the order of p1 and p2.
            if (chn == VectorDirectionChange.PositiveDirection)
            {
                if (!temp1.SetStartPointOfVector(p1)) return false;
                if (!temp1.SetEndPointOfVector(p2)) return false;
            }
            else
            {
                if (!temp1.SetStartPointOfVector(p2)) return false;
                if (!temp1.SetEndPointOfVector(p1)) return false;
            }

            List<double> length = new List<double>();
            List<double> angle1 = new List<double>();
            if (!temp1.VectorToPlaneInformation(ref length, ref angle1)) return false;
            angle = angle1[0];

            // rotation in construction plane
            myConstructionPlane.TransformIntoLocalPlane(ref p1);
            myConstructionPlane.TransformIntoLocalPlane(ref p2);
            myConstructionPlane.TransformIntoLocalPlane(ref p3);
            myConstructionPlane.TransformIntoLocalPlane(ref p4);
            Point2D pp = new Point2D(p1.X, p1.Y);
            Point2D pq = new Point2D(p2.X, p2.Y);
            Point2D newpoint = new Point2D(0, 0);
            if (!pq.Perpendicular(pp, ref newpoint, 1000.0)) return false;
            // Vertical plane through p1, spanned by the perpendicular point at +1000 and the point
            // 1000 units above p1. Its XY angle for p1 to p4 is the rotation.
            Plane3D temp2 = new Plane3D(new Point3D(pp.X, pp.Y, 0.0), new Point3D(newpoint.X, newpoint.Y, 0.0), new Point3D(pp.X, pp.Y, 1000.0));
            temp2.CalculateMatrix(Plane3DType.GlobalXY);
            NormalizedInformation3D temp3 = new NormalizedInformation3D(temp2);
            if (!temp3.SetStartPointOfVector(p1)) return false;
            if (!temp3.SetEndPointOfVector(p4)) return false;
            List<double> angle2 = new List<double>();
            if (!temp3.VectorToPlaneInformation(ref length, ref angle2)) return false;
            rotation = angle2[0];
            return true;
        }

        /// <summary>
        /// Computes nine cross-section points of a 4-point system. Height is |cs0 - cs1|, the
        /// half-width is half of |cs0 - cs2|, and the half-depth is half of |cs0 - cs3|. The points
        /// are built in the plane through cs0, cs1 and cs2 and then transformed to global
        /// coordinates. The list is cleared first, so it is empty on any false return.
        /// </summary>
        public bool GetSectionCardinalPoints(List<Point3D> CoordinateSystem, VectorDirectionChange VectorDirectionX, ref List<Point3D> CardinalPoints, ViewDirection viewdirection = ViewDirection.FromOutside)
        {
            CardinalPoints.Clear();
            if (CoordinateSystem.Count != 4)
                return false;
            if (myConstructionPlane.IsEmpty())
                return false;
            double height = CoordinateSystem[0].GetDistance(CoordinateSystem[1]);
            double width = CoordinateSystem[0].GetDistance(CoordinateSystem[2]) * 0.5;
            double depth = CoordinateSystem[0].GetDistance(CoordinateSystem[3]) * 0.5;
            // Example: distances 3, 4 and 6 give a height of 3, a half-width of 2 and a half-depth
            // of 3. Any of these below myEps fails.
            if (height < myEps || width < myEps || depth < myEps)
                return false;
            Plane3D pll = new Plane3D(CoordinateSystem[0], CoordinateSystem[1], CoordinateSystem[2]);
            if (!pll.CalculateMatrix(Plane3DType.GlobalXY))
                return false;
            double heightFactorStart = 0.0;
            // The section sits at local X = height when VectorDirectionX is negative, and at 0
            // otherwise. Rows run from +width down to -width. Within a row, the depth order is
            // reversed between the two view directions, which mirrors left and right.
            if (((VectorDirectionX == VectorDirectionChange.PositiveDirection) && (viewdirection == ViewDirection.FromInside))
                || ((VectorDirectionX == VectorDirectionChange.NegativeDirection) && (viewdirection == ViewDirection.FromOutside)))
            {
                if (viewdirection == ViewDirection.FromOutside)
                    heightFactorStart = height;
                CardinalPoints.Add(new Point3D(heightFactorStart, width, depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, width, 0.0));
                CardinalPoints.Add(new Point3D(heightFactorStart, width, -depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, 0.0, depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, 0.0, 0.0));
                CardinalPoints.Add(new Point3D(heightFactorStart, 0.0, -depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, -width, depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, -width, 0.0));
                CardinalPoints.Add(new Point3D(heightFactorStart, -width, -depth));
            }
            else
            {
                if (viewdirection == ViewDirection.FromInside)
                    heightFactorStart = height;
                CardinalPoints.Add(new Point3D(heightFactorStart, width, -depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, width, 0.0));
                CardinalPoints.Add(new Point3D(heightFactorStart, width, depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, 0.0, -depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, 0.0, 0.0));
                CardinalPoints.Add(new Point3D(heightFactorStart, 0.0, depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, -width, -depth));
                CardinalPoints.Add(new Point3D(heightFactorStart, -width, 0.0));
                CardinalPoints.Add(new Point3D(heightFactorStart, -width, depth));
            }
            // global
            pll.TransformIntoGlobalPlane(ref CardinalPoints);
            return true;
        }

        /// <summary>
        /// Maps the nine points in row order to Top, Middle and Bottom, each Left, Center and
        /// Right. The result is empty when the input is not ready or the computation fails.
        /// </summary>
        public Dictionary<CardinalPoint, Point3D> SectionCardinalPoints(List<Point3D> CoordinateSystem, VectorDirectionChange VectorDirectionX, ViewDirection viewdirection = ViewDirection.FromOutside)
        {
            Dictionary<CardinalPoint, Point3D> result = new Dictionary<CardinalPoint, Point3D>();
            if (CoordinateSystem.Count != 4)
                return result;
            if (myConstructionPlane.IsEmpty())
                return result;
            List<Point3D> CardinalPoints = new List<Point3D>(9);
            if (GetSectionCardinalPoints(CoordinateSystem, VectorDirectionX, ref CardinalPoints, viewdirection))
            {
                result.Add(CardinalPoint.TopLeft, CardinalPoints[0]);
                result.Add(CardinalPoint.TopCenter, CardinalPoints[1]);
                result.Add(CardinalPoint.TopRight, CardinalPoints[2]);
                result.Add(CardinalPoint.MiddleLeft, CardinalPoints[3]);
                result.Add(CardinalPoint.MiddleCenter, CardinalPoints[4]);
                result.Add(CardinalPoint.MiddleRight, CardinalPoints[5]);
                result.Add(CardinalPoint.BottomLeft, CardinalPoints[6]);
                result.Add(CardinalPoint.BottomCenter, CardinalPoints[7]);
                result.Add(CardinalPoint.BottomRight, CardinalPoints[8]);
            }
            return result;
        }

        /// <summary>
        /// Returns an empty list when the input is not 4 points or no construction plane exists.
        /// </summary>
        public List<Point3D> GetSectionCardinalPoints(List<Point3D> CoordinateSystem, VectorDirectionChange VectorDirectionX, ViewDirection viewdirection = ViewDirection.FromOutside)
        {
            List<Point3D> CardinalPoints = new List<Point3D>(9);
            if (CoordinateSystem.Count == 4 && !myConstructionPlane.IsEmpty())
            {
                GetSectionCardinalPoints(CoordinateSystem, VectorDirectionX, ref CardinalPoints, viewdirection);
            }
            return CardinalPoints;
        }

        /// <summary>
        /// Uses the stored main-vector sense as VectorDirectionX. If the main vector was never
        /// classified, the PositiveDirection default is used.
        /// </summary>
        public List<Point3D> GetSectionCardinalPoints(List<Point3D> CoordinateSystem, ViewDirection viewdirection = ViewDirection.FromOutside)
        {
            List<Point3D> CardinalPoints = new List<Point3D>(9);
            if (CoordinateSystem.Count == 4 && !myConstructionPlane.IsEmpty())
            {
                VectorDirection dir = VectorDirection.OrientationNo;
                VectorDirectionChange change = VectorDirectionChange.PositiveDirection;
                GetConstructionFloorInformation(ref dir, ref change);
                GetSectionCardinalPoints(CoordinateSystem, change, ref CardinalPoints, viewdirection);
            }
            return CardinalPoints;
        }

        public Dictionary<CardinalPoint, Point3D> SectionCardinalPoints(List<Point3D> CoordinateSystem, ViewDirection viewdirection = ViewDirection.FromOutside)
        {
            if (CoordinateSystem.Count == 4 && !myConstructionPlane.IsEmpty())
            {
                VectorDirection dir = VectorDirection.OrientationNo;
                VectorDirectionChange change = VectorDirectionChange.PositiveDirection;
                GetConstructionFloorInformation(ref dir, ref change);
                return SectionCardinalPoints(CoordinateSystem, change, viewdirection);
            }
            else
                return new Dictionary<CardinalPoint, Point3D>();
        }

        /// <summary>
        /// Builds an axis-aligned box in the construction plane's local system. The Y and Z ranges
        /// come from the nine outside-view cardinal points; the X range is set to 0 up to |cs0 -
        /// cs1| and is not read from the points. The eight corners are added with X changing
        /// fastest, then Y, then Z, and then transformed to global coordinates.
        /// </summary>
        public bool GetBoundingBox3D(List<Point3D> CoordinateSystem, VectorDirectionChange VectorDirectionX, ref List<Point3D> BoundingBoxPoints)
        {
            BoundingBoxPoints.Clear();
            if (CoordinateSystem.Count != 4)
                return false;
            if (myConstructionPlane.IsEmpty())
                return false;
            List<Point3D> CardinalPoints = GetSectionCardinalPoints(CoordinateSystem, VectorDirectionX, ViewDirection.FromOutside);
            // Fewer than nine points means the cardinal-point computation failed.
            if (CardinalPoints.Count != 9) return false;
            myConstructionPlane.TransformIntoLocalPlane(ref CardinalPoints);
            double minX = 0.0;
            double minY = CardinalPoints[0].Y;
            double minZ = CardinalPoints[0].Z;
            double maxX = CoordinateSystem[0].GetDistance(CoordinateSystem[1]);
            double maxY = CardinalPoints[0].Y;
            double maxZ = CardinalPoints[0].Z;
            for (int i = 1; i < 9; ++i)
            {
                minY = (minY < CardinalPoints[i].Y) ? minY : CardinalPoints[i].Y;
                minZ = (minZ < CardinalPoints[i].Z) ? minZ : CardinalPoints[i].Z;
                maxY = (maxY > CardinalPoints[i].Y) ? maxY : CardinalPoints[i].Y;
                maxZ = (maxZ > CardinalPoints[i].Z) ? maxZ : CardinalPoints[i].Z;
            }

            BoundingBoxPoints.Add(new Point3D(minX, minY, minZ));
            BoundingBoxPoints.Add(new Point3D(maxX, minY, minZ));
            BoundingBoxPoints.Add(new Point3D(minX, maxY, minZ));
            BoundingBoxPoints.Add(new Point3D(maxX, maxY, minZ));
            BoundingBoxPoints.Add(new Point3D(minX, minY, maxZ));
            BoundingBoxPoints.Add(new Point3D(maxX, minY, maxZ));
            BoundingBoxPoints.Add(new Point3D(minX, maxY, maxZ));
            BoundingBoxPoints.Add(new Point3D(maxX, maxY, maxZ));
            myConstructionPlane.TransformIntoGlobalPlane(ref BoundingBoxPoints);
            return true;
        }

        /// <summary>
        /// Uses the stored main-vector sense, with PositiveDirection as the default, and returns an
        /// empty list on failure.
        /// </summary>
        public List<Point3D> GetBoundingBox3D(List<Point3D> CoordinateSystem)
        {
            List<Point3D> boundingBoxPoints = new List<Point3D>(8);
            if (CoordinateSystem.Count == 4 && !myConstructionPlane.IsEmpty())
            {
                VectorDirection dir = VectorDirection.OrientationNo;
                VectorDirectionChange change = VectorDirectionChange.PositiveDirection;
                GetConstructionFloorInformation(ref dir, ref change);
                GetBoundingBox3D(CoordinateSystem, change, ref boundingBoxPoints);
            }
            return boundingBoxPoints;
        }

        /// <summary>
        /// Clears the list on failure, so callers get either eight corners or none.
        /// </summary>
        public List<Point3D> GetBoundingBox3D(List<Point3D> CoordinateSystem, VectorDirectionChange VectorDirectionX)
        {
            List<Point3D> boundingBoxPoints = new List<Point3D>(8);
            if (!GetBoundingBox3D(CoordinateSystem, VectorDirectionX, ref boundingBoxPoints))
                boundingBoxPoints.Clear();
            return boundingBoxPoints;
        }
    }
}
