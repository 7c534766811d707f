// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): the defining data of
// construction lines and splines that the add-ins read; only the members they call.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public partial class Xline
  {
    public Point3d BasePoint { get; set; }
  }

  public partial class Spline
  {
    /// <summary>The points the spline was fitted through; empty for a spline given by control points.</summary>
    public List<Point3d> FitPoints { get; } = new List<Point3d>();

    public bool HasFitData => FitPoints.Count > 0;

    public void PurgeFitData() => FitPoints.Clear();
  }
}
