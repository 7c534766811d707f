// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.EditorInput): picking one object, selecting
// several, type filters and the pick-first set; only the members the add-ins call. Only entities of the
// current space can be picked. The text host answers a pick with the object's id as the host prints it,
// "(23)" (or "23"), optionally followed by the picked point "x,y[,z]": "(23) 5,2". It answers a selection
// with ids on one line, separated by spaces or commas; ids that name no pickable entity are missed picks.
// GetSelection takes the pick-first set without asking when there is one, as the host does with PICKFIRST on.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
  public partial class Editor
  {
    private ObjectId[] _pickFirst = new ObjectId[0];

    /// <summary>The entity of the current space that an answer such as "(23)" names, or null.</summary>
    private Entity Pickable(string answer)
    {
      Database db = Document.Database;
      if (!long.TryParse(answer.Trim('(', ')'), NumberStyles.None, CultureInfo.InvariantCulture, out long handle)) return null;
      return new ObjectId(db, handle).GetObject() is Entity entity && !entity.IsErased && entity.OwnerId == db.CurrentSpaceId
        ? entity
        : null;
    }

    public PromptEntityResult GetEntity(PromptEntityOptions options)
    {
      while (true)
      {
        string answer = Ask(options.Message);
        if (answer == null) return new PromptEntityResult(PromptStatus.Cancel, ObjectId.Null, Point3d.Origin);
        if (answer == "") return new PromptEntityResult(PromptStatus.Error, ObjectId.Null, Point3d.Origin);
        string[] parts = answer.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
        Point3d picked = Point3d.Origin;
        Entity entity = Pickable(parts[0]);
        if (entity == null || parts.Length > 1 && !TryParsePoint(parts[1].Trim(), out picked))
          WriteMessage("\n*Invalid selection*");
        else if (!options.Allows(entity.GetType()))
          WriteMessage(options.RejectMessage);
        else
          return new PromptEntityResult(PromptStatus.OK, entity.ObjectId, picked);
      }
    }

    public PromptSelectionResult GetSelection(SelectionFilter filter) => GetSelection(new PromptSelectionOptions(), filter);

    public PromptSelectionResult GetSelection(PromptSelectionOptions options, SelectionFilter filter)
    {
      if (_pickFirst.Length > 0) return Selected(_pickFirst.Select(id => id.GetObject() as Entity), filter);
      string answer = Ask("\nSelect objects: ");
      if (answer == null) return new PromptSelectionResult(PromptStatus.Cancel, null);
      return Selected(answer.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(Pickable), filter);
    }

    /// <summary>Every entity of the drawing's layouts (model and paper space) that passes the filter.</summary>
    public PromptSelectionResult SelectAll(SelectionFilter filter)
    {
      var blockTable = (BlockTable)Document.Database.BlockTableId.GetObject();
      IEnumerable<Entity> all =
        from ObjectId spaceId in blockTable
        let space = (BlockTableRecord)spaceId.GetObject()
        where space.Name.StartsWith(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) ||
              space.Name.StartsWith(BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase)
        from ObjectId id in space
        select id.GetObject() as Entity;
      return Selected(all, filter);
    }

    public PromptSelectionResult SelectImplied() => Selected(_pickFirst.Select(id => id.GetObject() as Entity), null);

    public void SetImpliedSelection(ObjectId[] selectedObjects)
    {
      _pickFirst = selectedObjects ?? new ObjectId[0];
      Document.OnImpliedSelectionChanged();
    }

    /// <summary>The entities still in the drawing that pass the filter; an empty selection is an error.</summary>
    private static PromptSelectionResult Selected(IEnumerable<Entity> entities, SelectionFilter filter)
    {
      ObjectId[] ids = entities.Where(e => e != null && !e.IsErased && (filter == null || filter.Matches(e)))
                               .Select(e => e.ObjectId).Distinct().ToArray();
      return ids.Length == 0
        ? new PromptSelectionResult(PromptStatus.Error, null)
        : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(ids));
    }
  }

  public partial class PromptEntityOptions : PromptEditorOptions
  {
    private readonly List<KeyValuePair<Type, bool>> _allowed = new List<KeyValuePair<Type, bool>>();

    public PromptEntityOptions(string message) : base(message) { }

    internal string RejectMessage { get; private set; }

    public void SetRejectMessage(string message) => RejectMessage = message;

    public void AddAllowedClass(Type type, bool exactMatch) => _allowed.Add(new KeyValuePair<Type, bool>(type, exactMatch));

    /// <summary>Any type when no class was added, else one added exactly or (without exactMatch) by derivation.</summary>
    internal bool Allows(Type type) =>
      _allowed.Count == 0 || _allowed.Any(a => a.Key == type || !a.Value && a.Key.IsAssignableFrom(type));
  }

  public partial class PromptEntityResult : PromptResult
  {
    internal PromptEntityResult(PromptStatus status, ObjectId objectId, Point3d pickedPoint) : base(status, null)
    {
      ObjectId = objectId;
      PickedPoint = pickedPoint;
    }

    public ObjectId ObjectId { get; }
    public Point3d PickedPoint { get; }
  }

  public partial class PromptSelectionOptions { }

  public partial class PromptSelectionResult
  {
    internal PromptSelectionResult(PromptStatus status, SelectionSet value)
    {
      Status = status;
      Value = value;
    }

    public PromptStatus Status { get; }
    public SelectionSet Value { get; }
  }

  public partial class SelectionSet : IEnumerable
  {
    private readonly ObjectId[] _ids;

    internal SelectionSet(ObjectId[] ids) { _ids = ids; }

    public int Count => _ids.Length;

    public ObjectId[] GetObjectIds() => (ObjectId[])_ids.Clone();

    public IEnumerator GetEnumerator() => _ids.Select(id => new SelectedObject(id)).GetEnumerator();
  }

  public partial class SelectedObject
  {
    internal SelectedObject(ObjectId objectId) { ObjectId = objectId; }

    public ObjectId ObjectId { get; }
  }

  /// <summary>Entity types by DXF name (code 0): a comma list, case-insensitive. Other codes are not used by the add-ins.</summary>
  public partial class SelectionFilter
  {
    private static readonly Dictionary<string, string> DxfNames = new Dictionary<string, string>
    {
      { "Polyline", "LWPOLYLINE" }, { "Polyline2d", "POLYLINE" }, { "Polyline3d", "POLYLINE" }, { "DBText", "TEXT" },
      { "DBPoint", "POINT" }, { "BlockReference", "INSERT" }, { "AttributeDefinition", "ATTDEF" },
      { "AttributeReference", "ATTRIB" }, { "Table", "ACAD_TABLE" }, { "Solid3d", "3DSOLID" },
    };

    private readonly TypedValue[] _values;

    public SelectionFilter(TypedValue[] value) { _values = value; }

    internal static string DxfName(Entity entity) =>
      DxfNames.TryGetValue(entity.GetType().Name, out string name) ? name : entity.GetType().Name.ToUpperInvariant();

    internal bool Matches(Entity entity) =>
      _values.Where(v => v.TypeCode == (int)DxfCode.Start)
             .All(v => ((string)v.Value).Split(',').Any(n => n.Trim().Equals(DxfName(entity), StringComparison.OrdinalIgnoreCase)));
  }
}
