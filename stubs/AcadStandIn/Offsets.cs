// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): offset curves and closest
// points of lines, circles, arcs and polylines (straight and bulged segments), in the XY plane. An offset
// curve is a new curve with the source's entity properties (layer, linetype ...). A negative distance makes
// a circle or arc smaller and a closed polyline go inward; a line or an open polyline (by its first segment)
// goes toward smaller X, or smaller Y when that segment runs along X. An arc or circle shrunk to radius 0 or
// less throws eInvalidOffset, and so does a polyline whose offset shrinks a bulged segment so, or turns a
// straight one back against its source's direction (a closed one offset inward past its collapse). A
// polyline's offset moves each segment and joins two straight ones at their intersection; other joins that
// do not meet get a straight piece between them.
using System;
using System.Collections.Generic;
using System.Reflection;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public abstract partial class Curve
  {
    public virtual DBObjectCollection GetOffsetCurves(double offsetDist) => throw new Runtime.Exception(ErrorStatus.NotApplicable);

    public virtual Point3d GetClosestPointTo(Point3d givenPoint, bool extend) =>
      throw new Runtime.Exception(ErrorStatus.NotApplicable);

    /// <summary>The collection of one new curve that takes this curve's entity properties.</summary>
    internal DBObjectCollection Offspring(Curve curve)
    {
      foreach (FieldInfo f in typeof(Entity).GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
        f.SetValue(curve, f.GetValue(this));
      var result = new DBObjectCollection();
      result.Add(curve);
      return result;
    }
  }

  public partial class Line
  {
    public override DBObjectCollection GetOffsetCurves(double offsetDist)
    {
      Vector3d move = OffsetMath.PositiveSide(Delta) * offsetDist;
      return Offspring(new Line(StartPoint + move, EndPoint + move));
    }

    public override Point3d GetClosestPointTo(Point3d givenPoint, bool extend) =>
      OffsetMath.ClosestOnLine(StartPoint, EndPoint, givenPoint, extend, extend);
  }

  public partial class Circle
  {
    public override DBObjectCollection GetOffsetCurves(double offsetDist) =>
      Offspring(new Circle(Center, Normal, OffsetMath.Radius(Radius + offsetDist)));

    public override Point3d GetClosestPointTo(Point3d givenPoint, bool extend) =>
      OffsetMath.ClosestOnArc(Center, Radius, 0, 2 * Math.PI, givenPoint);
  }

  public partial class Arc
  {
    public override DBObjectCollection GetOffsetCurves(double offsetDist) =>
      Offspring(new Arc(Center, OffsetMath.Radius(Radius + offsetDist), StartAngle, EndAngle) { Normal = Normal });

    public override Point3d GetClosestPointTo(Point3d givenPoint, bool extend) =>
      OffsetMath.ClosestOnArc(Center, Radius, StartAngle, extend ? 2 * Math.PI : OffsetMath.Sweep(StartAngle, EndAngle), givenPoint);
  }

  public partial class Polyline
  {
    /// <summary>The segments of non-zero length: start, end and bulge.</summary>
    private List<Tuple<Point3d, Point3d, double>> Segments()
    {
      var segments = new List<Tuple<Point3d, Point3d, double>>();
      int count = Closed ? NumberOfVertices : NumberOfVertices - 1;
      for (int i = 0; i < count; i++)
      {
        Point3d a = GetPoint3dAt(i), b = GetPoint3dAt((i + 1) % NumberOfVertices);
        if (a.DistanceTo(b) > 1e-12) segments.Add(Tuple.Create(a, b, GetBulgeAt(i)));
      }
      return segments;
    }

    public override DBObjectCollection GetOffsetCurves(double offsetDist)
    {
      var segments = Segments();
      if (segments.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidOffset);
      // The distance to the left of the travel direction.
      double left;
      if (Closed)
      {
        double area = 0;
        foreach (var s in segments) area += OffsetMath.SignedArea(s.Item1, s.Item2, s.Item3);
        left = area > 0 ? -offsetDist : offsetDist;
      }
      else
      {
        Vector3d chord = segments[0].Item2 - segments[0].Item1;
        left = OffsetMath.PositiveSide(chord).DotProduct(OffsetMath.LeftNormal(chord)) > 0 ? offsetDist : -offsetDist;
      }

      var moved = segments.ConvertAll(s => OffsetMath.Move(s, left));
      // Where each moved segment meets the one before it, when both are straight.
      var corners = moved.ConvertAll(s => (Point3d?)null);
      for (int i = Closed ? 0 : 1; i < moved.Count; i++)
      {
        var before = moved[(i + moved.Count - 1) % moved.Count];
        if (before.Item3 == 0 && moved[i].Item3 == 0) corners[i] = OffsetMath.Intersect(before.Item1, before.Item2, moved[i].Item1, moved[i].Item2);
      }
      // A straight segment that its corners turn back against its source's direction has collapsed.
      for (int i = 0; i < moved.Count; i++)
      {
        Vector3d along = (corners[(i + 1) % moved.Count] ?? moved[i].Item2) - (corners[i] ?? moved[i].Item1);
        if (moved[i].Item3 == 0 && along.DotProduct(segments[i].Item2 - segments[i].Item1) < 0)
          throw new Runtime.Exception(ErrorStatus.InvalidOffset);
      }
      var result = new Polyline { Closed = Closed, Elevation = Elevation, Normal = Normal };
      for (int i = Closed ? 0 : 1; i < moved.Count; i++)
      {
        var before = moved[(i + moved.Count - 1) % moved.Count];
        var s = moved[i];
        Point3d? corner = corners[i];
        if (corner == null && before.Item2.DistanceTo(s.Item1) > 1e-9) Add(result, before.Item2, 0);
        Add(result, corner ?? s.Item1, s.Item3);
      }
      if (!Closed)
      {
        result.AddVertexAt(0, new Point2d(moved[0].Item1.X, moved[0].Item1.Y), moved[0].Item3, 0, 0);
        Add(result, moved[moved.Count - 1].Item2, 0);
      }
      return Offspring(result);
    }

    private static void Add(Polyline polyline, Point3d point, double bulge) =>
      polyline.AddVertexAt(polyline.NumberOfVertices, new Point2d(point.X, point.Y), bulge, 0, 0);

    public override Point3d GetClosestPointTo(Point3d givenPoint, bool extend)
    {
      var segments = Segments();
      Point3d best = StartPoint;
      for (int i = 0; i < segments.Count; i++)
      {
        var s = segments[i];
        Point3d p = s.Item3 == 0
          ? OffsetMath.ClosestOnLine(s.Item1, s.Item2, givenPoint, extend && !Closed && i == 0, extend && !Closed && i == segments.Count - 1)
          : OffsetMath.ClosestOnBulge(s, givenPoint);
        if (p.DistanceTo(givenPoint) < best.DistanceTo(givenPoint)) best = p;
      }
      return best;
    }
  }

  internal static class OffsetMath
  {
    internal static double Radius(double radius) => radius > 0 ? radius : throw new Runtime.Exception(ErrorStatus.InvalidOffset);

    internal static Vector3d LeftNormal(Vector3d d) => new Vector3d(-d.Y, d.X, 0) / Math.Sqrt(d.X * d.X + d.Y * d.Y);

    /// <summary>The unit normal of a direction in the XY plane on the side of larger X (or larger Y when it runs along X).</summary>
    internal static Vector3d PositiveSide(Vector3d d)
    {
      Vector3d n = LeftNormal(d);
      return n.X < -1e-12 || Math.Abs(n.X) <= 1e-12 && n.Y < 0 ? -n : n;
    }

    /// <summary>The counter-clockwise angle from start to end, in (0, 2 pi].</summary>
    internal static double Sweep(double start, double end)
    {
      double sweep = (end - start) % (2 * Math.PI);
      return sweep <= 0 ? sweep + 2 * Math.PI : sweep;
    }

    internal static Point3d ClosestOnLine(Point3d a, Point3d b, Point3d p, bool extendStart, bool extendEnd)
    {
      Vector3d d = b - a;
      double t = (p - a).DotProduct(d) / d.DotProduct(d);
      if (!extendStart) t = Math.Max(t, 0);
      if (!extendEnd) t = Math.Min(t, 1);
      return a + d * t;
    }

    /// <summary>The closest point on the arc from the start angle through a signed sweep (counter-clockwise when positive).</summary>
    internal static Point3d ClosestOnArc(Point3d center, double radius, double startAngle, double sweep, Point3d p)
    {
      double angle = Math.Atan2(p.Y - center.Y, p.X - center.X);
      double along = sweep > 0 ? angle - startAngle : startAngle - angle;
      along = (along % (2 * Math.PI) + 2 * Math.PI) % (2 * Math.PI);
      if (along <= Math.Abs(sweep) + 1e-12) return At(center, radius, angle);
      Point3d first = At(center, radius, startAngle), last = At(center, radius, startAngle + sweep);
      return first.DistanceTo(p) <= last.DistanceTo(p) ? first : last;
    }

    private static Point3d At(Point3d center, double radius, double angle) =>
      center + new Vector3d(radius * Math.Cos(angle), radius * Math.Sin(angle), 0);

    /// <summary>Centre and radius of a bulged segment: the centre lies left of the chord for a positive bulge below 1.</summary>
    private static Point3d Center(Tuple<Point3d, Point3d, double> s, out double radius)
    {
      Vector3d chord = s.Item2 - s.Item1;
      double b = s.Item3, length = Math.Sqrt(chord.X * chord.X + chord.Y * chord.Y);
      radius = length * (1 + b * b) / (4 * Math.Abs(b));
      return s.Item1 + chord / 2 + LeftNormal(chord) * (length / 2 * (1 - b * b) / (2 * b));
    }

    internal static Point3d ClosestOnBulge(Tuple<Point3d, Point3d, double> s, Point3d p)
    {
      Point3d c = Center(s, out double r);
      return ClosestOnArc(c, r, Math.Atan2(s.Item1.Y - c.Y, s.Item1.X - c.X), 4 * Math.Atan(s.Item3), p);
    }

    /// <summary>The segment moved sideways by a distance to the left of its travel direction.</summary>
    internal static Tuple<Point3d, Point3d, double> Move(Tuple<Point3d, Point3d, double> s, double left)
    {
      if (s.Item3 == 0)
      {
        Vector3d move = LeftNormal(s.Item2 - s.Item1) * left;
        return Tuple.Create(s.Item1 + move, s.Item2 + move, 0.0);
      }
      // A counter-clockwise segment turns about a centre on its left, so going left shrinks it.
      Point3d c = Center(s, out double r);
      double scale = Radius(s.Item3 > 0 ? r - left : r + left) / r;
      return Tuple.Create(c + (s.Item1 - c) * scale, c + (s.Item2 - c) * scale, s.Item3);
    }

    /// <summary>Where the lines through two segments meet, or null when they are parallel.</summary>
    internal static Point3d? Intersect(Point3d a1, Point3d a2, Point3d b1, Point3d b2)
    {
      Vector3d da = a2 - a1, db = b2 - b1, ab = b1 - a1;
      double cross = da.X * db.Y - da.Y * db.X;
      if (Math.Abs(cross) <= 1e-12 * da.Length * db.Length) return null;
      return a1 + da * ((ab.X * db.Y - ab.Y * db.X) / cross);
    }

    /// <summary>The segment's share of the signed area a closed polyline encloses (positive counter-clockwise).</summary>
    internal static double SignedArea(Point3d a, Point3d b, double bulge)
    {
      double area = (a.X * b.Y - b.X * a.Y) / 2;
      if (bulge == 0) return area;
      Tuple<Point3d, Point3d, double> s = Tuple.Create(a, b, bulge);
      Center(s, out double r);
      double theta = 4 * Math.Atan(bulge);
      return area + r * r / 2 * (theta - Math.Sin(theta));
    }
  }
}
