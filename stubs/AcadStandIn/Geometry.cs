// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Geometry): points, vectors and matrices,
// computed for real; only the members the add-ins call.
using System;
using System.Globalization;

namespace Autodesk.AutoCAD.Geometry
{
  public partial struct Point3d : IEquatable<Point3d>
  {
    public Point3d(double x, double y, double z)
    {
      X = x;
      Y = y;
      Z = z;
    }

    public double X { get; }
    public double Y { get; }
    public double Z { get; }

    public static Point3d Origin => new Point3d(0, 0, 0);

    public double DistanceTo(Point3d point) => GetVectorTo(point).Length;

    public Vector3d GetVectorTo(Point3d point) => point - this;

    public Vector3d GetAsVector() => new Vector3d(X, Y, Z);

    public Point3d TransformBy(Matrix3d m) => m.Apply(X, Y, Z, 1).ToPoint();

    public bool Equals(Point3d other) => X == other.X && Y == other.Y && Z == other.Z;

    public override bool Equals(object obj) => obj is Point3d p && Equals(p);

    public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 17);

    public static bool operator ==(Point3d a, Point3d b) => a.Equals(b);
    public static bool operator !=(Point3d a, Point3d b) => !a.Equals(b);
    public static Vector3d operator -(Point3d a, Point3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    public static Point3d operator +(Point3d p, Vector3d v) => new Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z);
    public static Point3d operator -(Point3d p, Vector3d v) => new Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z);

    public override string ToString() => string.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z);
  }

  public partial struct Point2d
  {
    public Point2d(double x, double y)
    {
      X = x;
      Y = y;
    }

    public double X { get; }
    public double Y { get; }

    public override string ToString() => string.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y);
  }

  public partial struct Vector3d : IEquatable<Vector3d>
  {
    public Vector3d(double x, double y, double z)
    {
      X = x;
      Y = y;
      Z = z;
    }

    public double X { get; }
    public double Y { get; }
    public double Z { get; }

    public static Vector3d XAxis => new Vector3d(1, 0, 0);
    public static Vector3d YAxis => new Vector3d(0, 1, 0);
    public static Vector3d ZAxis => new Vector3d(0, 0, 1);

    public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);

    public Vector3d GetNormal() => this / Length;

    public double DotProduct(Vector3d v) => X * v.X + Y * v.Y + Z * v.Z;

    public Vector3d CrossProduct(Vector3d v) => new Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X);

    public Vector3d TransformBy(Matrix3d m) => m.Apply(X, Y, Z, 0).ToVector();

    public bool Equals(Vector3d other) => X == other.X && Y == other.Y && Z == other.Z;

    public override bool Equals(object obj) => obj is Vector3d v && Equals(v);

    public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 17);

    public static Vector3d operator *(double d, Vector3d v) => new Vector3d(d * v.X, d * v.Y, d * v.Z);
    public static Vector3d operator *(Vector3d v, double d) => d * v;
    public static Vector3d operator /(Vector3d v, double d) => new Vector3d(v.X / d, v.Y / d, v.Z / d);
    public static Vector3d operator +(Vector3d a, Vector3d b) => new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
    public static Vector3d operator -(Vector3d a, Vector3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
    public static Vector3d operator -(Vector3d v) => new Vector3d(-v.X, -v.Y, -v.Z);

    public override string ToString() => string.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z);
  }

  public struct CoordinateSystem3d
  {
    public CoordinateSystem3d(Point3d origin, Vector3d xAxis, Vector3d yAxis)
    {
      Origin = origin;
      Xaxis = xAxis;
      Yaxis = yAxis;
      Zaxis = xAxis.CrossProduct(yAxis);
    }

    public Point3d Origin { get; }
    public Vector3d Xaxis { get; }
    public Vector3d Yaxis { get; }
    public Vector3d Zaxis { get; }
  }

  /// <summary>A 4x4 affine transformation, row-major, applied to column vectors.</summary>
  public partial struct Matrix3d
  {
    private readonly double[] _m;

    /// <summary>
    /// This constructor is private here, so callers cannot build a matrix from sixteen values as
    /// the host's public Matrix3d(double[]) constructor allows; only the static factories, Inverse
    /// and the multiplication operator create matrices in this stub.
    /// </summary>
    private Matrix3d(double[] m) { _m = m; }

    private double[] M => _m ?? Identity._m;

    public static Matrix3d Identity => new Matrix3d(new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 });

    public CoordinateSystem3d CoordinateSystem3d => new CoordinateSystem3d(
      Point3d.Origin.TransformBy(this), Vector3d.XAxis.TransformBy(this), Vector3d.YAxis.TransformBy(this));

    public static Matrix3d Displacement(Vector3d v) =>
      new Matrix3d(new double[] { 1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1 });

    /// <summary>Rotation by angle (counter-clockwise, right-hand rule) about an axis through center.</summary>
    public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
    {
      Vector3d u = axis.GetNormal();
      double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
      var r = new Matrix3d(new double[]
      {
        t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
        t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
        t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
        0, 0, 0, 1
      });
      return Displacement(center.GetAsVector()) * r * Displacement(-center.GetAsVector());
    }

    /// <summary>Maps a plane's coordinates to the world, the plane's X axis chosen by the arbitrary axis algorithm.</summary>
    public static Matrix3d PlaneToWorld(Vector3d normal)
    {
      Vector3d z = normal.GetNormal();
      Vector3d x = Math.Abs(z.X) < 1.0 / 64 && Math.Abs(z.Y) < 1.0 / 64
        ? Vector3d.YAxis.CrossProduct(z).GetNormal()
        : Vector3d.ZAxis.CrossProduct(z).GetNormal();
      Vector3d y = z.CrossProduct(x);
      return new Matrix3d(new double[] { x.X, y.X, z.X, 0, x.Y, y.Y, z.Y, 0, x.Z, y.Z, z.Z, 0, 0, 0, 0, 1 });
    }

    public Matrix3d Inverse()
    {
      // Gauss-Jordan elimination with partial pivoting.
      double[] a = (double[])M.Clone(), inv = (double[])Identity._m.Clone();
      for (int col = 0; col < 4; col++)
      {
        int pivot = col;
        for (int r = col + 1; r < 4; r++)
          if (Math.Abs(a[r * 4 + col]) > Math.Abs(a[pivot * 4 + col])) pivot = r;
        for (int k = 0; k < 4; k++)
        {
          Swap(a, col * 4 + k, pivot * 4 + k);
          Swap(inv, col * 4 + k, pivot * 4 + k);
        }
        double d = a[col * 4 + col];
        for (int k = 0; k < 4; k++)
        {
          a[col * 4 + k] /= d;
          inv[col * 4 + k] /= d;
        }
        for (int r = 0; r < 4; r++)
        {
          if (r == col) continue;
          double f = a[r * 4 + col];
          for (int k = 0; k < 4; k++)
          {
            a[r * 4 + k] -= f * a[col * 4 + k];
            inv[r * 4 + k] -= f * inv[col * 4 + k];
          }
        }
      }
      return new Matrix3d(inv);
    }

    private static void Swap(double[] a, int i, int j)
    {
      double t = a[i];
      a[i] = a[j];
      a[j] = t;
    }

    public static Matrix3d operator *(Matrix3d a, Matrix3d b)
    {
      var m = new double[16];
      for (int r = 0; r < 4; r++)
      for (int c = 0; c < 4; c++)
      for (int k = 0; k < 4; k++)
        m[r * 4 + c] += a.M[r * 4 + k] * b.M[k * 4 + c];
      return new Matrix3d(m);
    }

    internal Homogeneous Apply(double x, double y, double z, double w)
    {
      double[] m = M;
      return new Homogeneous(m[0] * x + m[1] * y + m[2] * z + m[3] * w,
                             m[4] * x + m[5] * y + m[6] * z + m[7] * w,
                             m[8] * x + m[9] * y + m[10] * z + m[11] * w);
    }

    internal struct Homogeneous
    {
      private readonly double _x, _y, _z;

      public Homogeneous(double x, double y, double z)
      {
        _x = x;
        _y = y;
        _z = z;
      }

      public Point3d ToPoint() => new Point3d(_x, _y, _z);
      public Vector3d ToVector() => new Vector3d(_x, _y, _z);
    }
  }
}
