// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): measuring the simple
// curves (parameters, distances, points, enclosed area, plane, extents, explode) and the drawing's
// extents, computed from their geometry; only the members the add-ins call.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
  public abstract partial class Drawable
  {
    /// <summary>The box around what is drawn, or null when there is none.</summary>
    public virtual Extents3d? Bounds => null;
  }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
  /// <summary>An axis-aligned box; the default value is the box at the origin.</summary>
  public partial struct Extents3d
  {
    private Point3d _min, _max;

    public Extents3d(Point3d min, Point3d max)
    {
      _min = min;
      _max = max;
    }

    public Point3d MinPoint => _min;
    public Point3d MaxPoint => _max;

    public void AddPoint(Point3d point)
    {
      _min = new Point3d(Math.Min(_min.X, point.X), Math.Min(_min.Y, point.Y), Math.Min(_min.Z, point.Z));
      _max = new Point3d(Math.Max(_max.X, point.X), Math.Max(_max.Y, point.Y), Math.Max(_max.Z, point.Z));
    }

    public void AddExtents(Extents3d src)
    {
      AddPoint(src._min);
      AddPoint(src._max);
    }

    /// <summary>Becomes the box around the transformed corners.</summary>
    public void TransformBy(Matrix3d transform)
    {
      Point3d a = _min, b = _max;
      for (int i = 0; i < 8; i++)
      {
        Point3d p = new Point3d((i & 1) == 0 ? a.X : b.X, (i & 2) == 0 ? a.Y : b.Y, (i & 4) == 0 ? a.Z : b.Z).TransformBy(transform);
        if (i == 0) _min = _max = p;
        else AddPoint(p);
      }
    }

    public override string ToString() => "(" + _min + "," + _max + ")";
  }

  public abstract partial class DBObject
  {
    /// <summary>The object's automation object, read late-bound; here it gives the object's area.</summary>
    public object AcadObject => new AcadComObject(this);

    public sealed class AcadComObject
    {
      private readonly DBObject _owner;

      internal AcadComObject(DBObject owner) { _owner = owner; }

      public double Area => _owner is Curve c ? c.Area : _owner is Region r ? r.Area : _owner is Hatch h ? h.Area
        : throw new Runtime.Exception(ErrorStatus.NotApplicable);
    }
  }

  public abstract partial class Entity
  {
    /// <summary>Throws when the entity has no extents.</summary>
    public virtual Extents3d GeometricExtents => throw new Runtime.Exception(ErrorStatus.NotApplicable);

    public override Extents3d? Bounds
    {
      get
      {
        try { return GeometricExtents; }
        catch (Runtime.Exception) { return null; }
      }
    }

    public virtual Plane GetPlane() => throw new Runtime.Exception(ErrorStatus.NotApplicable);

    /// <summary>Adds the simpler, non-resident entities that make this one up.</summary>
    public virtual void Explode(DBObjectCollection entitySet) => throw new Runtime.Exception(ErrorStatus.NotApplicable);
  }

  /// <summary>
  /// A curve is measured along its spans; within a span the parameter grows evenly with the distance.
  /// Parameters: Line 0..length, Arc StartAngle..EndAngle, Circle 0..2 pi, Polyline 0..number of segments.
  /// </summary>
  public abstract partial class Curve
  {
    internal virtual List<CurveSpan> Spans() => throw new Runtime.Exception(ErrorStatus.NotApplicable);

    internal virtual double ParamWidth(CurveSpan span) => 1;

    public virtual double StartParam => 0;

    public double EndParam => StartParam + Spans().Sum(ParamWidth);

    public double GetDistanceAtParameter(double value)
    {
      CurveSpan s = Locate(value, false, out double fraction, out double before);
      return s == null ? 0 : before + fraction * s.Length;
    }

    public Point3d GetPointAtDist(double value) => Locate(value, true, out double fraction, out _)?.PointAt(fraction) ?? StartPoint;

    /// <summary>The span holding a parameter (or a distance), the fraction along it and the length before it.</summary>
    private CurveSpan Locate(double value, bool byDistance, out double fraction, out double before)
    {
      List<CurveSpan> spans = Spans();
      double param = StartParam;
      fraction = before = 0;
      for (int i = 0; i < spans.Count; i++)
      {
        CurveSpan s = spans[i];
        double at = byDistance ? before : param, width = byDistance ? s.Length : ParamWidth(s);
        if (value <= at + width || i == spans.Count - 1)
        {
          fraction = width == 0 ? 0 : (value - at) / width;
          return s;
        }
        param += ParamWidth(s);
        before += s.Length;
      }
      return null;
    }

    /// <summary>The area enclosed, an open curve being closed by its chord; never negative.</summary>
    public double Area => Math.Abs(CurveSpan.Enclosed(Spans(), out _));

    public Curve3d GetGeCurve() => new Curve3d(Spans());

    public override Extents3d GeometricExtents => CurveSpan.ExtentsOf(Spans());
  }

  public partial class Line
  {
    internal override List<CurveSpan> Spans() => new List<CurveSpan> { CurveSpan.Straight(StartPoint, EndPoint) };

    internal override double ParamWidth(CurveSpan span) => span.Length;

    public override Plane GetPlane() => new Plane(StartPoint, Vector3d.ZAxis);
  }

  public partial class Circle
  {
    internal override List<CurveSpan> Spans() => new List<CurveSpan> { CurveSpan.Circular(Center, Radius, 0, 2 * Math.PI) };

    internal override double ParamWidth(CurveSpan span) => Math.Abs(span.Sweep);

    public override Plane GetPlane() => new Plane(Center, Normal);
  }

  public partial class Arc
  {
    internal override List<CurveSpan> Spans()
    {
      double sweep = CurveSpan.Mod(EndAngle - StartAngle);
      return new List<CurveSpan> { CurveSpan.Circular(Center, Radius, StartAngle, sweep == 0 ? 2 * Math.PI : sweep) };
    }

    internal override double ParamWidth(CurveSpan span) => Math.Abs(span.Sweep);

    public override double StartParam => StartAngle;

    public override Plane GetPlane() => new Plane(Center, Normal);
  }

  public partial class Polyline
  {
    internal override List<CurveSpan> Spans()
    {
      var spans = new List<CurveSpan>();
      int n = NumberOfVertices;
      for (int i = 0; i < (Closed ? n : n - 1); i++)
        spans.Add(CurveSpan.FromBulge(GetPoint3dAt(i), GetPoint3dAt((i + 1) % n), GetBulgeAt(i)));
      return spans;
    }

    public override Plane GetPlane() => new Plane(Point3d.Origin + Normal * Elevation, Normal);

    /// <summary>Lines for the straight segments and counter-clockwise arcs for the bulged ones, on the polyline's layer.</summary>
    public override void Explode(DBObjectCollection entitySet)
    {
      foreach (CurveSpan s in Spans())
      {
        double from = s.Sweep > 0 ? s.StartAngle : s.StartAngle + s.Sweep;
        Curve piece = s.IsArc
          ? new Arc(s.Center, s.Radius, CurveSpan.Mod(from), CurveSpan.Mod(from + Math.Abs(s.Sweep))) { Normal = Normal }
          : (Curve)new Line(s.Start, s.End);
        piece.LayerId = LayerId;
        entitySet.Add(piece);
      }
    }
  }

  public partial class Database
  {
    /// <summary>The corners of the model space's extents; with nothing drawn, min (1e20,..) and max (-1e20,..).</summary>
    public Point3d Extmin => ModelSpaceExtents()?.MinPoint ?? new Point3d(1e20, 1e20, 1e20);

    public Point3d Extmax => ModelSpaceExtents()?.MaxPoint ?? new Point3d(-1e20, -1e20, -1e20);

    private Extents3d? ModelSpaceExtents()
    {
      Extents3d? all = null;
      var space = (BlockTableRecord)((BlockTable)BlockTableId.GetObject())[BlockTableRecord.ModelSpace].GetObject();
      foreach (ObjectId id in space)
      {
        Extents3d? e = (id.GetObject() as Entity)?.Bounds;
        if (e == null) continue;
        Extents3d sum = all ?? e.Value;
        sum.AddExtents(e.Value);
        all = sum;
      }
      return all;
    }
  }
}
