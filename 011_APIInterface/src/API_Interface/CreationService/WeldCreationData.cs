/*
 * Holds the settings for creating a weld as public fields. The constructor fills defaults: a
 * global XY plane through the origin with points at 1000 on X and Y, Standard -1, designation
 * "KEHL5", work area "W", positions "R" and "F", zero thicknesses and offset, -1 for the two int
 * options, and empty point and part lists.
 */
using API_Interface.Geometry;
using System.Collections.Generic;

namespace API_Interface.CreationService
{
    public class WeldCreationData
    {
        public int DebugMode;
        public Plane3D Plane;
        public CoordinateType PlaneCoordinateType;
        public int Standard;
        public string Designation;
        public string WorkArea;
        public string AdditionalText;
        public List<Point3D> Points;
        public string PositionY;
        public string PositionZ;
        public double ThicknessY;
        public double ThicknessZ;
        public int DoubleWeldInY;
        public List<int> ConnectedParts;
        public int MoveInYorZ;
        public double DeltaYZ;

        public WeldCreationData() //constructor
        {
            DebugMode = 0;
            Plane = new Plane3D(new Point3D(0, 0, 0), new Point3D(1000, 0, 0), new Point3D(0, 1000, 0),
                Plane3DType.GlobalXY);
            PlaneCoordinateType = CoordinateType.Global;
            Standard = -1;
            Designation = "KEHL5";
            WorkArea = "W";
            // The only text field left null rather than given a value.
            AdditionalText = null;
            Points = new List<Point3D>();
            PositionY = "R";
            PositionZ = "F";
            ThicknessY = 0;
            ThicknessZ = 0;
            DoubleWeldInY = -1;
            ConnectedParts = new List<int>();
            MoveInYorZ = -1;
            DeltaYZ = 0;
        }
    }
}
