// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices, EditorInput): view
// records and the editor's current view, which is kept as set; only the members the add-ins call.
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public abstract partial class AbstractViewTableRecord : SymbolTableRecord
  {
    public Point2d CenterPoint { get; set; }
    public double Height { get; set; }
    public double Width { get; set; }
    public Point3d Target { get; set; }
    public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
    public double ViewTwist { get; set; }
  }

  public partial class ViewTableRecord : AbstractViewTableRecord { }
}

namespace Autodesk.AutoCAD.EditorInput
{
  public partial class Editor
  {
    /// <summary>The drawing window's view: a plan view at the origin until one is set.</summary>
    private ViewTableRecord _currentView = new ViewTableRecord();

    public ViewTableRecord GetCurrentView() => (ViewTableRecord)_currentView.Copy();

    public void SetCurrentView(ViewTableRecord value) => _currentView = (ViewTableRecord)value.Copy();
  }
}
