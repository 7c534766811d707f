// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Geometry): geometric curves, planes and the
// curve-curve intersector, computed for real in plan (the stand-in's curves lie in planes parallel to XY);
// only the members the add-ins call.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.Geometry
{
  public abstract partial class Entity3d : RXObject { }

  /// <summary>A curve made of the straight and circular spans of a database curve.</summary>
  public partial class Curve3d : Entity3d
  {
    internal Curve3d(List<CurveSpan> spans) { Spans = spans; }

    internal List<CurveSpan> Spans { get; }

    public bool IsOn(Point3d point) => Spans.Any(s => s.Contains(point, true));
  }

  /// <summary>
  /// The points where two curves cross or touch, and the stretches where they overlap (which give no
  /// points). A curve intersected with itself gives its self-crossings: neighbouring spans meeting at
  /// their shared vertex do not count.
  /// </summary>
  public partial class CurveCurveIntersector3d : Entity3d
  {
    private readonly List<Point3d> _points = new List<Point3d>();
    private readonly int _overlaps;

    public CurveCurveIntersector3d(Curve3d curve1, Curve3d curve2, Vector3d planeNormal)
    {
      bool self = ReferenceEquals(curve1, curve2);
      List<CurveSpan> a = curve1.Spans.Where(s => s.Length > CurveSpan.Tol).ToList();
      List<CurveSpan> b = curve2.Spans.Where(s => s.Length > CurveSpan.Tol).ToList();
      bool loop = a.Count > 0 && CurveSpan.Flat(a[0].Start, a[a.Count - 1].End) <= CurveSpan.Tol;
      for (int i = 0; i < a.Count; i++)
      for (int j = self ? i + 1 : 0; j < b.Count; j++)
      {
        List<Point3d> met = CurveSpan.Meet(a[i], b[j], out bool overlap);
        foreach (Point3d p in met)
        {
          if (self && (j == i + 1 && CurveSpan.Flat(p, a[i].End) <= CurveSpan.Tol ||
                       loop && i == 0 && j == a.Count - 1 && CurveSpan.Flat(p, a[0].Start) <= CurveSpan.Tol)) continue;
          if (!_points.Any(q => CurveSpan.Flat(p, q) <= CurveSpan.Tol)) _points.Add(p);
        }
        if (overlap) _overlaps++;
      }
    }

    public int NumberOfIntersectionPoints => _points.Count;

    public int OverlapCount() => _overlaps;
  }

  /// <summary>A straight span, or a circular one about Center from StartAngle by Sweep (counter-clockwise when positive).</summary>
  internal sealed class CurveSpan
  {
    internal const double Tol = 1e-8;
    private const double FullTurn = 2 * Math.PI;

    public Point3d Start, End, Center;
    public double Radius, StartAngle, Sweep;
    public bool IsArc;

    public static CurveSpan Straight(Point3d start, Point3d end) => new CurveSpan { Start = start, End = end };

    public static CurveSpan Circular(Point3d center, double radius, double startAngle, double sweep)
    {
      var s = new CurveSpan { IsArc = true, Center = center, Radius = radius, StartAngle = startAngle, Sweep = sweep };
      s.Start = s.At(startAngle);
      s.End = Math.Abs(sweep) >= FullTurn ? s.Start : s.At(startAngle + sweep);
      return s;
    }

    /// <summary>A polyline segment: the bulge is the tangent of a quarter of the arc's angle, positive counter-clockwise.</summary>
    public static CurveSpan FromBulge(Point3d start, Point3d end, double bulge)
    {
      if (bulge == 0 || Flat(start, end) == 0) return Straight(start, end);
      double k = (1 - bulge * bulge) / (4 * bulge);
      var center = new Point3d((start.X + end.X) / 2 - (end.Y - start.Y) * k, (start.Y + end.Y) / 2 + (end.X - start.X) * k, start.Z);
      CurveSpan s = Circular(center, Flat(center, start), Math.Atan2(start.Y - center.Y, start.X - center.X), 4 * Math.Atan(bulge));
      s.Start = start;
      s.End = end;
      return s;
    }

    public static double Flat(Point3d p, Point3d q) => Math.Sqrt((p.X - q.X) * (p.X - q.X) + (p.Y - q.Y) * (p.Y - q.Y));

    public static double Mod(double angle)
    {
      angle %= FullTurn;
      return angle < 0 ? angle + FullTurn : angle;
    }

    public double Length => IsArc ? Radius * Math.Abs(Sweep) : Start.DistanceTo(End);

    public Point3d At(double angle) => Center + new Vector3d(Radius * Math.Cos(angle), Radius * Math.Sin(angle), 0);

    public Point3d PointAt(double fraction) =>
      fraction == 0 ? Start : fraction == 1 ? End : IsArc ? At(StartAngle + fraction * Sweep) : Start + (End - Start) * fraction;

    public CurveSpan Reversed()
    {
      var r = (CurveSpan)MemberwiseClone();
      r.Start = End;
      r.End = Start;
      r.StartAngle = StartAngle + Sweep;
      r.Sweep = -Sweep;
      return r;
    }

    /// <summary>Where a point (near the span's line or circle) lies along the span: 0 at the start, 1 at the end.</summary>
    public double FractionOf(Point3d p)
    {
      if (!IsArc)
      {
        double dx = End.X - Start.X, dy = End.Y - Start.Y, l2 = dx * dx + dy * dy;
        return l2 == 0 ? 0 : ((p.X - Start.X) * dx + (p.Y - Start.Y) * dy) / l2;
      }
      double sweep = Math.Abs(Sweep), a = Math.Atan2(p.Y - Center.Y, p.X - Center.X) - StartAngle;
      double delta = Mod(Sweep > 0 ? a : -a);
      if (delta > Math.PI + sweep / 2) delta -= FullTurn; // outside the arc, nearer its start
      return delta / sweep;
    }

    /// <summary>Whether the point lies on the span in plan (and at its height when withZ).</summary>
    public bool Contains(Point3d p, bool withZ = false)
    {
      Point3d q = PointAt(Math.Max(0, Math.Min(1, FractionOf(p))));
      return Flat(p, q) <= Tol && (!withZ || Math.Abs(p.Z - q.Z) <= Tol);
    }

    /// <summary>The ends, and for an arc the quadrant points it passes.</summary>
    public IEnumerable<Point3d> ExtremePoints()
    {
      yield return Start;
      yield return End;
      if (!IsArc) yield break;
      for (int k = 0; k < 4; k++)
      {
        Point3d q = Center + new Vector3d(k == 0 ? Radius : k == 2 ? -Radius : 0, k == 1 ? Radius : k == 3 ? -Radius : 0, 0);
        double f = FractionOf(q);
        if (f >= 0 && f <= 1) yield return q;
      }
    }

    public static Extents3d ExtentsOf(IEnumerable<CurveSpan> spans)
    {
      Extents3d? all = null;
      foreach (Point3d p in spans.SelectMany(s => s.ExtremePoints()))
      {
        Extents3d e = all ?? new Extents3d(p, p);
        e.AddPoint(p);
        all = e;
      }
      return all ?? throw new Runtime.Exception(ErrorStatus.NotApplicable);
    }

    /// <summary>
    /// Signed area (counter-clockwise positive) that the spans enclose, an open chain being closed by its
    /// chord, with the area's centroid: the polygon of the span ends plus each arc's circular segment.
    /// </summary>
    public static double Enclosed(IList<CurveSpan> spans, out Point3d centroid)
    {
      var v = spans.Select(s => s.Start).ToList();
      if (spans.Count > 0) v.Add(spans[spans.Count - 1].End);
      double area = 0, mx = 0, my = 0;
      for (int i = 0; i < v.Count; i++)
      {
        Point3d p = v[i], q = v[(i + 1) % v.Count];
        double cross = p.X * q.Y - q.X * p.Y;
        area += cross / 2;
        mx += (p.X + q.X) * cross / 6;
        my += (p.Y + q.Y) * cross / 6;
      }
      foreach (CurveSpan s in spans.Where(s => s.IsArc))
      {
        double sweep = Math.Abs(s.Sweep), segment = s.Radius * s.Radius / 2 * (s.Sweep - Math.Sin(s.Sweep));
        double d = 4 * s.Radius * Math.Pow(Math.Sin(sweep / 2), 3) / (3 * (sweep - Math.Sin(sweep)));
        Point3d c = s.Center + new Vector3d(d * Math.Cos(s.StartAngle + s.Sweep / 2), d * Math.Sin(s.StartAngle + s.Sweep / 2), 0);
        area += segment;
        mx += segment * c.X;
        my += segment * c.Y;
      }
      centroid = new Point3d(mx / area, my / area, v.Count > 0 ? v[0].Z : 0);
      return area;
    }

    /// <summary>The points where two spans meet; none when they overlap along a stretch.</summary>
    public static List<Point3d> Meet(CurveSpan a, CurveSpan b, out bool overlap)
    {
      overlap = false;
      List<Point3d> carrier = CarrierPoints(a, b, out bool coincident);
      if (!coincident)
        return carrier.Where(p => a.Contains(p) && b.Contains(p)).Select(p => a.PointAt(Math.Max(0, Math.Min(1, a.FractionOf(p))))).ToList();
      // One line or circle: the ends of either span that lie on the other, and an overlap if some
      // stretch between them lies on both.
      var f = new List<double>();
      if (b.Contains(a.Start)) f.Add(0);
      if (b.Contains(a.End)) f.Add(1);
      foreach (Point3d p in new[] { b.Start, b.End })
        if (a.Contains(p)) f.Add(Math.Max(0, Math.Min(1, a.FractionOf(p))));
      f.Sort();
      for (int i = 0; i + 1 < f.Count; i++)
        if ((f[i + 1] - f[i]) * a.Length > Tol && b.Contains(a.PointAt((f[i] + f[i + 1]) / 2))) overlap = true;
      return overlap ? new List<Point3d>() : f.Select(a.PointAt).ToList();
    }

    /// <summary>Where the spans' lines or circles meet in plan; for one same line or circle, the spans' ends.</summary>
    private static List<Point3d> CarrierPoints(CurveSpan a, CurveSpan b, out bool coincident)
    {
      coincident = false;
      var points = new List<Point3d>();
      if (!a.IsArc && !b.IsArc)
      {
        Vector3d r = a.End - a.Start, s = b.End - b.Start, w = b.Start - a.Start;
        double den = r.X * s.Y - r.Y * s.X, lr = Math.Sqrt(r.X * r.X + r.Y * r.Y);
        if (Math.Abs(den) <= 1e-12 * lr * Math.Sqrt(s.X * s.X + s.Y * s.Y))
          coincident = Math.Abs(w.X * r.Y - w.Y * r.X) / lr <= Tol;
        else
          points.Add(a.Start + r * ((w.X * s.Y - w.Y * s.X) / den));
      }
      else if (a.IsArc != b.IsArc)
      {
        CurveSpan line = a.IsArc ? b : a, arc = a.IsArc ? a : b;
        Vector3d d = line.End - line.Start;
        double l2 = d.X * d.X + d.Y * d.Y;
        Point3d foot = line.Start + d * (((arc.Center.X - line.Start.X) * d.X + (arc.Center.Y - line.Start.Y) * d.Y) / l2);
        double h = Flat(foot, arc.Center);
        if (h <= arc.Radius + Tol)
        {
          double half = h >= arc.Radius - Tol ? 0 : Math.Sqrt(arc.Radius * arc.Radius - h * h) / Math.Sqrt(l2);
          points.Add(foot + d * half);
          points.Add(foot - d * half);
        }
      }
      else
      {
        double d = Flat(a.Center, b.Center);
        if (d <= Tol) coincident = Math.Abs(a.Radius - b.Radius) <= Tol;
        else if (d <= a.Radius + b.Radius + Tol && d >= Math.Abs(a.Radius - b.Radius) - Tol)
        {
          double along = (d * d + a.Radius * a.Radius - b.Radius * b.Radius) / (2 * d);
          bool tangent = Math.Abs(d - a.Radius - b.Radius) <= Tol || Math.Abs(d - Math.Abs(a.Radius - b.Radius)) <= Tol;
          double h = tangent ? 0 : Math.Sqrt(Math.Max(0, a.Radius * a.Radius - along * along));
          Vector3d u = (b.Center - a.Center) / d, n = new Vector3d(-u.Y, u.X, 0);
          points.Add(a.Center + u * along + n * h);
          points.Add(a.Center + u * along - n * h);
        }
      }
      if (coincident) points.AddRange(new[] { a.Start, a.End, b.Start, b.End });
      return points;
    }
  }

  public abstract partial class Surface : Entity3d { }

  public abstract partial class PlanarEntity : Surface
  {
    private Point3d _origin;
    private Vector3d _u, _v;

    /// <summary>Sets the plane from a point, a reference axis (projected onto the plane) and a normal.</summary>
    internal void Define(Point3d origin, Vector3d uAxis, Vector3d normal)
    {
      Vector3d n = normal.GetNormal();
      _origin = origin;
      _u = (uAxis - n * uAxis.DotProduct(n)).GetNormal();
      _v = n.CrossProduct(_u);
    }

    internal Point3d Origin => _origin;
    internal Vector3d UAxis => _u;
    internal Vector3d VAxis => _v;

    public Vector3d Normal => _u.CrossProduct(_v);

    public bool IsCoplanarTo(PlanarEntity otherPlnEnt) =>
      Normal.CrossProduct(otherPlnEnt.Normal).Length <= 1e-10 &&
      Math.Abs((otherPlnEnt._origin - _origin).DotProduct(Normal)) <= CurveSpan.Tol;

    public PointOnSurface GetClosestPointTo(Point3d point) =>
      new PointOnSurface(point - Normal * (point - _origin).DotProduct(Normal));
  }

  public partial class Plane : PlanarEntity
  {
    public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }

    public Plane(Point3d origin, Vector3d normal) { Set(origin, normal); }

    public Plane(Point3d origin, Vector3d uAxis, Vector3d vAxis) { Define(origin, uAxis, uAxis.CrossProduct(vAxis)); }

    public Plane(Plane source) { Define(source.Origin, source.UAxis, source.Normal); }

    /// <summary>The reference axis is chosen by the arbitrary axis algorithm, as for Matrix3d.PlaneToWorld.</summary>
    public void Set(Point3d point, Vector3d normal) => Define(point, Matrix3d.PlaneToWorld(normal).CoordinateSystem3d.Xaxis, normal);
  }

  public partial class PointOnSurface : Entity3d
  {
    private readonly Point3d _point;

    internal PointOnSurface(Point3d point) { _point = point; }

    public Point3d GetPoint() => _point;
  }

  public partial struct Vector3d
  {
    /// <summary>The angle of the vector's projection, counter-clockwise about the normal from the plane's reference axis, in [0, 2 pi).</summary>
    public double AngleOnPlane(PlanarEntity plane)
    {
      double a = Math.Atan2(DotProduct(plane.VAxis), DotProduct(plane.UAxis));
      if (a < 0) a += 2 * Math.PI;
      return a < 2 * Math.PI ? a : 0;
    }
  }
}
