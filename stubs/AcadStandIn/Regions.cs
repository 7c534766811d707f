// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): regions, extruded solids,
// hatches and surfaces, measured from their boundaries; only the members the add-ins call.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  /// <summary>A planar area bounded by one closed loop of spans.</summary>
  public partial class Region : Entity
  {
    private List<CurveSpan> _boundary = new List<CurveSpan>();

    public Region() { }

    public double Area => Math.Abs(CurveSpan.Enclosed(_boundary, out _));

    public double Perimeter => _boundary.Sum(s => s.Length);

    public Vector3d Normal { get; private set; } = Vector3d.ZAxis;

    internal Point3d Centroid
    {
      get
      {
        CurveSpan.Enclosed(_boundary, out Point3d centroid);
        return centroid;
      }
    }

    public override Extents3d GeometricExtents => CurveSpan.ExtentsOf(_boundary);

    /// <summary>A region for each closed loop that the curves make, alone or joined end to end.</summary>
    public static DBObjectCollection CreateFromCurves(DBObjectCollection curveSegments)
    {
      List<Curve> curves = curveSegments.Cast<Curve>().ToList();
      var regions = new DBObjectCollection();
      foreach (List<CurveSpan> loop in Loops(curves))
        regions.Add(new Region { _boundary = loop, Normal = curves[0].GetPlane().Normal });
      return regions;
    }

    /// <summary>The closed loops of the curves: a closed curve is one; open ones are chained end to end.</summary>
    internal static List<List<CurveSpan>> Loops(IEnumerable<Curve> curves)
    {
      var loops = new List<List<CurveSpan>>();
      var open = new List<List<CurveSpan>>();
      foreach (Curve curve in curves)
      {
        List<CurveSpan> spans = curve.Spans().Where(s => s.Length > CurveSpan.Tol).ToList();
        if (spans.Count > 0) (Meets(spans[spans.Count - 1].End, spans[0].Start) ? loops : open).Add(spans);
      }
      while (open.Count > 0)
      {
        List<CurveSpan> loop = open[0];
        open.RemoveAt(0);
        while (!Meets(loop[loop.Count - 1].End, loop[0].Start))
        {
          Point3d end = loop[loop.Count - 1].End;
          List<CurveSpan> next = open.Find(o => Meets(o[0].Start, end) || Meets(o[o.Count - 1].End, end))
            ?? throw new Runtime.Exception(ErrorStatus.InvalidInput);
          open.Remove(next);
          loop.AddRange(Meets(next[0].Start, end) ? next : Enumerable.Reverse(next).Select(s => s.Reversed()));
        }
        loops.Add(loop);
      }
      return loops;
    }

    private static bool Meets(Point3d p, Point3d q) => CurveSpan.Flat(p, q) <= CurveSpan.Tol;
  }

  public partial class Solid3d : Entity
  {
    private Point3d _centroid;

    public Solid3d() { }

    /// <summary>Sweeps the region along its normal (the taper is not modelled).</summary>
    public void Extrude(Region region, double height, double taperAngle) =>
      _centroid = region.Centroid + region.Normal * (height / 2);

    public Solid3dMassProperties MassProperties => new Solid3dMassProperties(_centroid);
  }

  public partial struct Solid3dMassProperties
  {
    internal Solid3dMassProperties(Point3d centroid) { Centroid = centroid; }

    public Point3d Centroid { get; }
  }

  [Flags]
  public enum HatchLoopTypes { Default = 0, External = 1, Outermost = 16 }

  public partial class Hatch : Entity
  {
    private readonly List<CurveSpan> _spans = new List<CurveSpan>();

    public Hatch() { }

    public double Area { get; private set; }

    /// <summary>
    /// Adds a boundary loop made of curves of the drawing. The first loop and those marked External or
    /// Outermost add their area; the others are islands and take theirs away.
    /// </summary>
    public void AppendLoop(HatchLoopTypes loopType, ObjectIdCollection dbObjIds)
    {
      foreach (List<CurveSpan> loop in Region.Loops(dbObjIds.Cast<ObjectId>().Select(id => (Curve)id.GetObject())))
      {
        bool outer = _spans.Count == 0 || (loopType & (HatchLoopTypes.External | HatchLoopTypes.Outermost)) != 0;
        Area += (outer ? 1 : -1) * Math.Abs(CurveSpan.Enclosed(loop, out _));
        _spans.AddRange(loop);
      }
    }

    public override Extents3d GeometricExtents => CurveSpan.ExtentsOf(_spans);
  }

  /// <summary>Surfaces are not modelled here: a surface holds the area and perimeter it is made with.</summary>
  public partial class Surface : Entity
  {
    private readonly double _area;

    public Surface() { }

    /// <summary>Stand-in only: a surface of the given area and perimeter.</summary>
    public Surface(double area, double perimeter)
    {
      _area = area;
      Perimeter = perimeter;
    }

    public double GetArea() => _area;

    public double Perimeter { get; }
  }
}
