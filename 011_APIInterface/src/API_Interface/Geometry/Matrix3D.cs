namespace API_Interface.Geometry
{
    /// <summary>
    /// 4x4 affine matrix in row-vector layout (M11..M14 the first row, the offsets in the fourth
    /// row): a point (x, y, z, 1) times the matrix gives the transformed point.
    /// </summary>
    public class Matrix3D
    {
        private readonly double[] m;

        public Matrix3D(double m11, double m12, double m13, double m14, double m21, double m22, double m23, double m24,
            double m31, double m32, double m33, double m34, double offsetX, double offsetY, double offsetZ, double m44)
        {
            m = new[] { m11, m12, m13, m14, m21, m22, m23, m24, m31, m32, m33, m34, offsetX, offsetY, offsetZ, m44 };
        }

        public Point3D Transform(Point3D p)
        {
            double x = p.X * m[0] + p.Y * m[4] + p.Z * m[8] + m[12];
            double y = p.X * m[1] + p.Y * m[5] + p.Z * m[9] + m[13];
            double z = p.X * m[2] + p.Y * m[6] + p.Z * m[10] + m[14];
            double w = p.X * m[3] + p.Y * m[7] + p.Z * m[11] + m[15];
            return w == 1.0 || w == 0.0 ? new Point3D(x, y, z) : new Point3D(x / w, y / w, z / w);
        }
    }
}
