// Stand-in additions for the CAD host's API that BelneRex's main window uses: the small vector and 3x3 matrix of
// Tekla.Common.Geometry (MainWindow.TeklaConnections rotates a unit vector with them). Plain arithmetic, no host.
namespace Tekla.Common.Geometry
{
    public partial struct Vector3
    {
        public double X, Y, Z;
        public Vector3(double x, double y, double z) { X = x; Y = y; Z = z; }
    }

    /// <summary>A 3x3 matrix given by its rows; matrix times column vector.</summary>
    public partial class Matrix3
    {
        public Vector3 Row0, Row1, Row2;
        public Matrix3(Vector3 row0, Vector3 row1, Vector3 row2) { Row0 = row0; Row1 = row1; Row2 = row2; }

        public static Vector3 operator *(Matrix3 m, Vector3 v)
        {
            return new Vector3(m.Row0.X * v.X + m.Row0.Y * v.Y + m.Row0.Z * v.Z,
                               m.Row1.X * v.X + m.Row1.Y * v.Y + m.Row1.Z * v.Z,
                               m.Row2.X * v.X + m.Row2.Y * v.Y + m.Row2.Z * v.Z);
        }
    }
}
