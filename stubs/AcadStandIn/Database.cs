// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): an in-memory drawing
// with object ids, transactions, objects, entities and symbol tables; only the members the add-ins call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

  public partial struct ObjectId : IEquatable<ObjectId>
  {
    private readonly long _handle;

    internal ObjectId(Database database, long handle)
    {
      Database = database;
      _handle = handle;
    }

    public static ObjectId Null => new ObjectId();

    public Database Database { get; }

    public bool IsNull => _handle == 0;

    public bool IsErased => GetObject()?.IsErased ?? false;

    public bool IsValid => GetObject() != null && !IsErased;

    public RXClass ObjectClass => GetObject()?.GetRXClass();

    internal long Handle => _handle;

    internal DBObject GetObject() => IsNull ? null : Database.Lookup(_handle);

    public bool Equals(ObjectId other) => _handle == other._handle && Database == other.Database;

    public override bool Equals(object obj) => obj is ObjectId id && Equals(id);

    public override int GetHashCode() => _handle.GetHashCode();

    public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
    public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);

    public override string ToString() => "(" + _handle + ")";
  }

  public static class HostApplicationServices
  {
    /// <summary>
    /// Null until a caller sets it, unlike AutoCAD, where the host keeps it on the database of the
    /// active drawing.
    /// </summary>
    public static Database WorkingDatabase { get; set; }
  }

  public partial class Database : IDisposable
  {
    private readonly Dictionary<long, DBObject> _objects = new Dictionary<long, DBObject>();
    private long _nextHandle = 0x10;

    /// <summary>
    /// Both arguments are ignored: this stub always builds model and paper space, layer 0, the
    /// Continuous linetype and the Standard text style, whereas AutoCAD builds a default drawing
    /// only when buildDefaultDrawing is true.
    /// </summary>
    public Database(bool buildDefaultDrawing, bool noDocument)
    {
      TransactionManager = new TransactionManager(this);
      var blockTable = new BlockTable();
      BlockTableId = AddDBObject(blockTable);
      CurrentSpaceId = blockTable.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
      blockTable.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
      var layerTable = new LayerTable();
      LayerTableId = AddDBObject(layerTable);
      Clayer = layerTable.Add(new LayerTableRecord { Name = "0" });
      // These two records belong to no table here, unlike AutoCAD, where the linetype table and
      // the text style table own them.
      ContinuousLinetype = AddDBObject(new LinetypeTableRecord { Name = "Continuous" });
      Textstyle = AddDBObject(new TextStyleTableRecord { Name = "Standard" });
      Initialize();
    }

    /// <summary>Further default objects of the drawing, added by other parts of the stand-in.</summary>
    partial void Initialize();

    public TransactionManager TransactionManager { get; }
    public ObjectId BlockTableId { get; }
    public ObjectId LayerTableId { get; }
    public ObjectId CurrentSpaceId { get; set; }
    public ObjectId Clayer { get; set; }
    public ObjectId ContinuousLinetype { get; }
    public ObjectId Textstyle { get; set; }

    public ObjectId AddDBObject(DBObject obj)
    {
      long handle = _nextHandle++;
      _objects[handle] = obj;
      obj.ObjectId = new ObjectId(this, handle);
      return obj.ObjectId;
    }

    internal DBObject Lookup(long handle) => _objects.TryGetValue(handle, out DBObject obj) ? obj : null;

    internal void Remove(DBObject obj)
    {
      _objects.Remove(obj.ObjectId.Handle);
      obj.ObjectId = ObjectId.Null;
    }

    /// <summary>
    /// Does nothing here, whereas AutoCAD stops or resumes recording undo for the database.
    /// </summary>
    public void DisableUndoRecording(bool disable) { }

    public void Dispose() { }
  }

  public partial class TransactionManager
  {
    private readonly Database _database;
    private readonly List<Transaction> _stack = new List<Transaction>();

    internal TransactionManager(Database database) { _database = database; }

    public Transaction TopTransaction => _stack.Count == 0 ? null : _stack[_stack.Count - 1];

    public Transaction StartTransaction() => Push(new Transaction(this, TopTransaction));

    /// <summary>
    /// The open-close transaction goes on the same stack here, so it becomes TopTransaction and
    /// nests like any other, whereas AutoCAD keeps it apart from the transaction manager's stack.
    /// </summary>
    public OpenCloseTransaction StartOpenCloseTransaction() => Push(new OpenCloseTransaction(this, TopTransaction));

    private T Push<T>(T transaction) where T : Transaction
    {
      _stack.Add(transaction);
      return transaction;
    }

    internal void Pop(Transaction transaction) => _stack.Remove(transaction);

    internal Database Database => _database;
  }

  /// <summary>
  /// Objects are live: a change is seen at once. Commit keeps the changes (the outermost commit closes
  /// the objects); disposing without Commit rolls back what the transaction changed or added.
  /// </summary>
  public partial class Transaction : IDisposable
  {
    private readonly Transaction _parent;
    private readonly Dictionary<DBObject, DBObject> _snapshots = new Dictionary<DBObject, DBObject>();
    private readonly List<DBObject> _added = new List<DBObject>();
    private bool _done;

    internal Transaction(TransactionManager manager, Transaction parent)
    {
      TransactionManager = manager;
      _parent = parent;
    }

    public TransactionManager TransactionManager { get; }

    public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false);

    public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
    {
      DBObject obj = id.GetObject() ?? throw new Runtime.Exception(ErrorStatus.NullObjectId);
      if (obj.IsErased && !openErased) throw new Runtime.Exception(ErrorStatus.WasErased);
      obj.Transaction = this;
      if (mode == OpenMode.ForWrite) obj.UpgradeOpen();
      return obj;
    }

    public void AddNewlyCreatedDBObject(DBObject obj, bool add)
    {
      if (!add) return;
      obj.Transaction = this;
      obj.IsWriteEnabled = true;
      _added.Add(obj);
    }

    internal void Snapshot(DBObject obj)
    {
      if (_done)
      {
        _parent?.Snapshot(obj);
        return;
      }
      for (Transaction t = this; t != null; t = t._parent)
        if (t._added.Contains(obj)) return;
      if (!_snapshots.ContainsKey(obj)) _snapshots[obj] = obj.Copy();
    }

    public void Commit()
    {
      _done = true;
      if (_parent != null)
      {
        _parent._added.AddRange(_added);
        foreach (var pair in _snapshots)
          if (!_parent._snapshots.ContainsKey(pair.Key)) _parent._snapshots[pair.Key] = pair.Value;
      }
      else
      {
        var closing = new List<DBObject>(_snapshots.Keys);
        closing.AddRange(_added);
        foreach (DBObject obj in closing) obj.Close();
      }
      TransactionManager.Pop(this);
    }

    public void Abort()
    {
      _done = true;
      foreach (var pair in _snapshots) pair.Key.RestoreFrom(pair.Value);
      foreach (DBObject obj in _added)
        if (!obj.ObjectId.IsNull) obj.Database.Remove(obj);
      TransactionManager.Pop(this);
    }

    public void Dispose()
    {
      if (!_done) Abort();
    }
  }

  public partial class OpenCloseTransaction : Transaction
  {
    internal OpenCloseTransaction(TransactionManager manager, Transaction parent) : base(manager, parent) { }
  }

  public abstract partial class DBObject : Drawable
  {
    private ObjectId _objectId;

    public ObjectId ObjectId
    {
      get => _objectId;
      internal set => _objectId = value;
    }

    public Database Database => _objectId.Database;

    public ObjectId OwnerId { get; internal set; }

    public bool IsErased { get; private set; }

    public bool IsWriteEnabled { get; internal set; }

    public bool IsModified => IsWriteEnabled;

    internal Transaction Transaction { get; set; }

    public void UpgradeOpen()
    {
      Transaction?.Snapshot(this);
      IsWriteEnabled = true;
    }

    public void DowngradeOpen() => IsWriteEnabled = false;

    public void Erase() => Erase(true);

    public void Erase(bool erasing)
    {
      // Erasing an object opened only for read opens it for write here, whereas AutoCAD throws
      // eNotOpenForWrite.
      if (!IsWriteEnabled) UpgradeOpen();
      IsErased = erasing;
      OnErased(erasing);
    }

    /// <summary>Further work when the object is erased or unerased, added by other parts of the stand-in.</summary>
    partial void OnErased(bool erasing);

    /// <summary>The object closes at the end of the outermost transaction that opened it for write.</summary>
    internal void Close()
    {
      OnClose();
      IsWriteEnabled = false;
    }

    /// <summary>Further work when a modified object closes, added by other parts of the stand-in.</summary>
    partial void OnClose();

    internal DBObject Copy() => (DBObject)MemberwiseClone();

    internal void RestoreFrom(DBObject snapshot)
    {
      for (Type t = GetType(); t != null; t = t.BaseType)
        foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.DeclaredOnly))
          f.SetValue(this, f.GetValue(snapshot));
      IsWriteEnabled = false;
    }
  }

  public abstract partial class Entity : DBObject
  {
    private ObjectId _layerId;

    public ObjectId LayerId
    {
      get => _layerId;
      set => _layerId = value;
    }

    public string Layer => (_layerId.GetObject() as SymbolTableRecord)?.Name ?? "0";

    public ObjectId LinetypeId { get; set; }

    public string Linetype => (LinetypeId.GetObject() as SymbolTableRecord)?.Name ?? "ByLayer";

    /// <summary>
    /// allowHidden is ignored, so any layer id is taken, whereas AutoCAD refuses a hidden layer
    /// unless it is true.
    /// </summary>
    public void SetLayerId(ObjectId layerId, bool allowHidden) => LayerId = layerId;

    /// <summary>
    /// Highlight and Unhighlight do nothing here, while AutoCAD shows or clears the highlight on
    /// screen.
    /// </summary>
    public void Highlight() { }

    public void Unhighlight() { }

    public override string ToString() => GetType().Name + " layer=" + Layer;
  }

  public abstract partial class SymbolTable : DBObject, IEnumerable
  {
    private readonly Dictionary<string, ObjectId> _records = new Dictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);

    public bool Has(string name) => _records.TryGetValue(name, out ObjectId id) && !id.IsErased;

    public ObjectId this[string name] =>
      Has(name) ? _records[name] : throw new Runtime.Exception(ErrorStatus.KeyNotFound);

    public ObjectId Add(SymbolTableRecord record)
    {
      ObjectId id = Database.AddDBObject(record);
      record.OwnerId = ObjectId;
      _records[record.Name] = id;
      return id;
    }

    internal void Rename(string oldName, string newName)
    {
      ObjectId id = _records[oldName];
      _records.Remove(oldName);
      _records[newName] = id;
    }

    public IEnumerator GetEnumerator()
    {
      foreach (ObjectId id in new List<ObjectId>(_records.Values))
        if (id.IsValid) yield return id;
    }
  }

  public abstract partial class SymbolTableRecord : DBObject
  {
    private string _name;

    public string Name
    {
      get => _name;
      set
      {
        if (_name != null && OwnerId.GetObject() is SymbolTable table) table.Rename(_name, value);
        _name = value;
      }
    }
  }

  public partial class BlockTable : SymbolTable { }

  public partial class BlockTableRecord : SymbolTableRecord, IEnumerable
  {
    public const string ModelSpace = "*Model_Space";
    public const string PaperSpace = "*Paper_Space";

    private readonly List<ObjectId> _entities = new List<ObjectId>();

    public ObjectId AppendEntity(Entity entity)
    {
      ObjectId id = Database.AddDBObject(entity);
      entity.OwnerId = ObjectId;
      if (entity.LayerId.IsNull) entity.LayerId = Database.Clayer;
      _entities.Add(id);
      return id;
    }

    public IEnumerator GetEnumerator()
    {
      foreach (ObjectId id in _entities.ToArray())
        if (id.IsValid) yield return id;
    }
  }

  public partial class LayerTable : SymbolTable { }

  public partial class LayerTableRecord : SymbolTableRecord { }

  public partial class LinetypeTableRecord : SymbolTableRecord { }

  public partial class TextStyleTableRecord : SymbolTableRecord { }
}
