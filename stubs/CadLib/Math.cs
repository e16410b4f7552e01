// Stand-in for CadLib's geometry types (WW.Math, WW.Math.Geometry, WW.Drawing; CadLib is not served):
// plain vectors, points, bounds and a matrix with the operations CaldaZa's CCadLibHelper calls.
namespace WW.Math
{
    public struct Vector2D
    {
        public Vector2D(double x, double y) { X = x; Y = y; }
        public double X;
        public double Y;
        public static Vector2D operator /(Vector2D v, double d) => new Vector2D(v.X / d, v.Y / d);
        public static explicit operator Vector3D(Vector2D v) => new Vector3D(v.X, v.Y, 0);
    }

    public struct Vector3D
    {
        public Vector3D(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X;
        public double Y;
        public double Z;
        public static Vector3D operator *(Vector3D v, double d) => new Vector3D(v.X * d, v.Y * d, v.Z * d);
        public static explicit operator Point3D(Vector3D v) => new Point3D(v);
    }

    public struct Point2D
    {
        public Point2D(double x, double y) { X = x; Y = y; }
        public double X;
        public double Y;
        public static explicit operator Vector2D(Point2D p) => new Vector2D(p.X, p.Y);
    }

    public struct Point3D
    {
        public Point3D(double x, double y, double z) { X = x; Y = y; Z = z; }
        public Point3D(Vector3D v) : this(v.X, v.Y, v.Z) { }
        public double X;
        public double Y;
        public double Z;
    }

    // Scale and translation only, which is all the helper builds.
    public class Matrix4D
    {
        public Matrix4D(double sx, double sy, double tx, double ty) { ScaleX = sx; ScaleY = sy; OffsetX = tx; OffsetY = ty; }
        public double ScaleX { get; }
        public double ScaleY { get; }
        public double OffsetX { get; }
        public double OffsetY { get; }
    }

    public class Bounds2D
    {
        public bool Initialized { get; private set; }
        public Point2D Min { get; private set; }
        public Point2D Max { get; private set; }
        public Vector2D Delta => new Vector2D(Max.X - Min.X, Max.Y - Min.Y);

        public void Update(Point2D p)
        {
            Min = Initialized ? new Point2D(System.Math.Min(Min.X, p.X), System.Math.Min(Min.Y, p.Y)) : p;
            Max = Initialized ? new Point2D(System.Math.Max(Max.X, p.X), System.Math.Max(Max.Y, p.Y)) : p;
            Initialized = true;
        }
    }

    public class Bounds3D
    {
        public bool Initialized { get; private set; }
        public Point3D Corner1 { get; private set; }
        public Point3D Corner2 { get; private set; }
        public Vector3D Delta => new Vector3D(Corner2.X - Corner1.X, Corner2.Y - Corner1.Y, Corner2.Z - Corner1.Z);
        public Point3D Center => new Point3D((Corner1.X + Corner2.X) / 2, (Corner1.Y + Corner2.Y) / 2, (Corner1.Z + Corner2.Z) / 2);

        public void Update(Point3D p)
        {
            Corner1 = Initialized ? new Point3D(System.Math.Min(Corner1.X, p.X), System.Math.Min(Corner1.Y, p.Y), System.Math.Min(Corner1.Z, p.Z)) : p;
            Corner2 = Initialized ? new Point3D(System.Math.Max(Corner2.X, p.X), System.Math.Max(Corner2.Y, p.Y), System.Math.Max(Corner2.Z, p.Z)) : p;
            Initialized = true;
        }
    }
}

namespace WW.Math.Geometry
{
    public class Rectangle2D
    {
        public Rectangle2D(double minX, double minY, double maxX, double maxY) { MinX = minX; MinY = minY; MaxX = maxX; MaxY = maxY; }
        public double MinX { get; }
        public double MinY { get; }
        public double MaxX { get; }
        public double MaxY { get; }
    }
}

namespace WW.Drawing
{
    public struct ArgbColor
    {
        public ArgbColor(int r, int g, int b) { R = r; G = g; B = b; }
        public int R;
        public int G;
        public int B;
    }
}
