// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): the simple entities
// (curves and text) with their defining data; only the members the add-ins call. Measuring and
// offsetting live in the other files of the stand-in.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public abstract partial class Curve : Entity
  {
    public virtual Point3d StartPoint
    {
      get => throw new Runtime.Exception(ErrorStatus.NotApplicable);
      set => throw new Runtime.Exception(ErrorStatus.NotApplicable);
    }

    public virtual Point3d EndPoint
    {
      get => throw new Runtime.Exception(ErrorStatus.NotApplicable);
      set => throw new Runtime.Exception(ErrorStatus.NotApplicable);
    }

    /// <summary>Moves the start (or end) to a point on the curve's extension.</summary>
    public virtual void Extend(bool extendStart, Point3d toPoint) => throw new Runtime.Exception(ErrorStatus.NotApplicable);
  }

  public partial class Line : Curve
  {
    public Line() { }

    public Line(Point3d pointer1, Point3d pointer2)
    {
      StartPoint = pointer1;
      EndPoint = pointer2;
    }

    public override Point3d StartPoint { get; set; }

    public override Point3d EndPoint { get; set; }

    public Vector3d Delta => EndPoint - StartPoint;

    public double Length => Delta.Length;

    /// <summary>Angle of the line in the XY plane, in [0, 2 pi); exact for lines along the axes.</summary>
    public double Angle
    {
      get
      {
        Vector3d d = Delta;
        if (d.Y == 0) return d.X < 0 ? Math.PI : 0;
        if (d.X == 0) return d.Y > 0 ? Math.PI / 2 : 3 * Math.PI / 2;
        double a = Math.Atan2(d.Y, d.X);
        return a < 0 ? a + 2 * Math.PI : a;
      }
    }

    public override void Extend(bool extendStart, Point3d toPoint)
    {
      if (extendStart) StartPoint = toPoint;
      else EndPoint = toPoint;
    }

    public override string ToString() => base.ToString() + " " + StartPoint + "-" + EndPoint;
  }

  public partial class Circle : Curve
  {
    public Circle() { }

    public Circle(Point3d center, Vector3d normal, double radius)
    {
      Center = center;
      Normal = normal;
      Radius = radius;
    }

    public Point3d Center { get; set; }
    public Vector3d Normal { get; set; } = Vector3d.ZAxis;
    public double Radius { get; set; }

    public override Point3d StartPoint => Center + new Vector3d(Radius, 0, 0);
    public override Point3d EndPoint => StartPoint;

    public override string ToString() =>
      base.ToString() + " center=" + Center + " radius=" + Radius.ToString(CultureInfo.InvariantCulture);
  }

  /// <summary>A counter-clockwise arc in the XY plane from StartAngle to EndAngle (radians).</summary>
  public partial class Arc : Curve
  {
    public Arc() { }

    public Arc(Point3d center, double radius, double startAngle, double endAngle)
    {
      Center = center;
      Radius = radius;
      StartAngle = startAngle;
      EndAngle = endAngle;
    }

    public Point3d Center { get; set; }
    public Vector3d Normal { get; set; } = Vector3d.ZAxis;
    public double Radius { get; set; }
    public double StartAngle { get; set; }
    public double EndAngle { get; set; }

    public override Point3d StartPoint => PointAtAngle(StartAngle);
    public override Point3d EndPoint => PointAtAngle(EndAngle);

    /// <summary>
    /// Normal is ignored: the point is always in the XY plane through Center, whereas AutoCAD
    /// measures the angle in the plane given by the arc's normal.
    /// </summary>
    internal Point3d PointAtAngle(double angle) =>
      Center + new Vector3d(Radius * Math.Cos(angle), Radius * Math.Sin(angle), 0);

    public override string ToString() => base.ToString() + " center=" + Center + " radius=" +
      Radius.ToString(CultureInfo.InvariantCulture) + " angles=" + StartAngle.ToString(CultureInfo.InvariantCulture) +
      "," + EndAngle.ToString(CultureInfo.InvariantCulture);
  }

  /// <summary>A lightweight polyline: vertices in the XY plane (at Elevation), each with the bulge of the segment that starts there.</summary>
  public partial class Polyline : Curve
  {
    private readonly List<Point2d> _points = new List<Point2d>();
    private readonly List<double> _bulges = new List<double>();

    public bool Closed { get; set; }
    public double Elevation { get; set; }
    public Vector3d Normal { get; set; } = Vector3d.ZAxis;
    public int NumberOfVertices => _points.Count;

    /// <summary>
    /// startWidth and endWidth are ignored, unlike AutoCAD, which keeps widths for each segment.
    /// </summary>
    public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth)
    {
      _points.Insert(index, pt);
      _bulges.Insert(index, bulge);
    }

    public Point2d GetPoint2dAt(int index) => _points[index];

    /// <summary>
    /// Elevation becomes Z and Normal is ignored, whereas AutoCAD maps the vertex from the plane
    /// given by the normal into world coordinates.
    /// </summary>
    public Point3d GetPoint3dAt(int index) => new Point3d(_points[index].X, _points[index].Y, Elevation);

    public double GetBulgeAt(int index) => _bulges[index];

    public void SetBulgeAt(int index, double bulge) => _bulges[index] = bulge;

    public override Point3d StartPoint => GetPoint3dAt(0);
    public override Point3d EndPoint => Closed ? StartPoint : GetPoint3dAt(NumberOfVertices - 1);

    public override string ToString() => base.ToString() + (Closed ? " closed" : "") + " vertices=" +
      string.Join(" ", Enumerable.Range(0, NumberOfVertices).Select(i =>
        GetPoint2dAt(i) + (GetBulgeAt(i) != 0 ? "b" + GetBulgeAt(i).ToString(CultureInfo.InvariantCulture) : "")));
  }

  public partial class Polyline2d : Curve { }

  public partial class Polyline3d : Curve { }

  public partial class Xline : Curve { }

  public partial class Ray : Curve { }

  public partial class Spline : Curve { }

  public partial class Ellipse : Curve { }

  public enum TextHorizontalMode { TextLeft = 0, TextCenter = 1, TextRight = 2, TextAlign = 3, TextMid = 4, TextFit = 5 }

  public enum TextVerticalMode { TextBase = 0, TextBottom = 1, TextVerticalMid = 2, TextTop = 3 }

  public partial class DBText : Entity
  {
    public string TextString { get; set; } = "";
    public ObjectId TextStyleId { get; set; }
    public double Height { get; set; }
    public double Rotation { get; set; }
    public Point3d Position { get; set; }
    public Point3d AlignmentPoint { get; set; }
    public Vector3d Normal { get; set; } = Vector3d.ZAxis;
    public TextHorizontalMode HorizontalMode { get; set; }
    public TextVerticalMode VerticalMode { get; set; }

    public override string ToString() => base.ToString() + " \"" + TextString + "\" at " +
      (HorizontalMode == TextHorizontalMode.TextLeft && VerticalMode == TextVerticalMode.TextBase ? Position : AlignmentPoint) +
      " height=" + Height.ToString(CultureInfo.InvariantCulture);
  }
}
