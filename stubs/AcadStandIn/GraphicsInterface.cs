// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.GraphicsInterface): what a jig's preview
// draws through; only the members the add-ins call. Nothing is rendered: drawn objects are kept in a list.
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
  public abstract partial class Drawable : RXObject { }

  public abstract partial class CommonDraw : RXObject
  {
    public bool IsDragging { get; internal set; }
  }

  public partial class WorldDraw : CommonDraw
  {
    public WorldGeometry Geometry { get; } = new WorldGeometry();
  }

  public abstract partial class Geometry : RXObject
  {
    /// <summary>What was drawn, in order.</summary>
    public List<Drawable> Drawn { get; } = new List<Drawable>();

    public bool Draw(Drawable value)
    {
      Drawn.Add(value);
      return true;
    }
  }

  public partial class WorldGeometry : Geometry { }
}
