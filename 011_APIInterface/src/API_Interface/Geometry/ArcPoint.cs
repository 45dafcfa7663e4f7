/*
 * A Point3D that also carries a radius and a Bulg flag; by default Radius is double.MaxValue and
 * Bulg is true, and the two-dimensional constructor fixes z at 0.
 */
namespace API_Interface.Geometry
{
    public class ArcPoint : Point3D
    {
        public double Radius { get; set; }
        public bool Bulg { get; set; }
        public ArcPoint():base()
        {
            Radius = double.MaxValue;
            Bulg = true;
        }
        public ArcPoint(double x, double y, double z, double r, bool b):base(x,y,z)
        {
            Radius = r;
            Bulg = b;
        }
        public ArcPoint(double x, double y, double r, bool b) : base(x, y, 0)
        {
            Radius = r;
            Bulg = b;
        }
    }
}
