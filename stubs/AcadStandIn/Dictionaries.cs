// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): dictionaries, extension
// dictionaries, xrecords and result buffers; only the members the add-ins call.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  public partial class ResultBuffer : DisposableWrapper, IEnumerable
  {
    private readonly List<TypedValue> _values = new List<TypedValue>();

    public ResultBuffer() { }

    public ResultBuffer(params TypedValue[] values) { _values.AddRange(values); }

    public void Add(TypedValue value) => _values.Add(value);

    public TypedValue[] AsArray() => _values.ToArray();

    public IEnumerator GetEnumerator() => _values.GetEnumerator();
  }

  /// <summary>Named entries (keys compared without case), each an object owned by the dictionary.</summary>
  public partial class DBDictionary : DBObject
  {
    // Replaced, never changed in place, so that a transaction's snapshot keeps the old entries.
    private Dictionary<string, ObjectId> _entries = new Dictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);

    public bool Contains(string searchKey) => _entries.TryGetValue(searchKey, out ObjectId id) && !id.IsErased;

    public ObjectId GetAt(string entryName) =>
      Contains(entryName) ? _entries[entryName] : throw new Runtime.Exception(ErrorStatus.KeyNotFound);

    public ObjectId SetAt(string searchKey, DBObject newValue)
    {
      ObjectId id = newValue.ObjectId.IsNull ? Database.AddDBObject(newValue) : newValue.ObjectId;
      newValue.OwnerId = ObjectId;
      _entries = new Dictionary<string, ObjectId>(_entries, StringComparer.OrdinalIgnoreCase) { [searchKey] = id };
      return id;
    }
  }

  public partial class Xrecord : DBObject
  {
    private TypedValue[] _data = new TypedValue[0];

    /// <summary>A copy of the record's values is handed out and taken in.</summary>
    public ResultBuffer Data
    {
      get => new ResultBuffer(_data);
      set => _data = value?.AsArray() ?? new TypedValue[0];
    }
  }

  public abstract partial class DBObject
  {
    private ObjectId _extensionDictionary;

    public ObjectId ExtensionDictionary => _extensionDictionary;

    /// <summary>Raised when an undo restores the object: never here, since this stand-in keeps no undo history.</summary>
    public event EventHandler ModifyUndone { add { } remove { } }

    /// <summary>Gives the object an extension dictionary unless it has one.</summary>
    public void CreateExtensionDictionary()
    {
      if (!_extensionDictionary.IsNull) return;
      var dictionary = new DBDictionary();
      _extensionDictionary = Database.AddDBObject(dictionary);
      dictionary.OwnerId = ObjectId;
    }
  }
}
