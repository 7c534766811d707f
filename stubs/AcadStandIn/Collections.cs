// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): typed values and the
// object collections; only the members the add-ins call.
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  /// <summary>
  /// DxfCode.Start is the only group code this stub names, while the host's enum names the other
  /// codes too; TypedValue takes a plain int code in either case.
  /// </summary>
  public enum DxfCode { Start = 0 }

  public partial struct TypedValue
  {
    public TypedValue(int typeCode, object value)
    {
      TypeCode = (short)typeCode;
      Value = value;
    }

    public short TypeCode { get; }
    public object Value { get; }
  }

  /// <summary>Objects that are not (yet) in a drawing, such as offset curves or exploded pieces.</summary>
  public partial class DBObjectCollection : DisposableWrapper, IList
  {
    private readonly ArrayList _items = new ArrayList();

    public DBObject this[int index]
    {
      get => (DBObject)_items[index];
      set => _items[index] = value;
    }

    object IList.this[int index]
    {
      get => _items[index];
      set => _items[index] = value;
    }

    public int Count => _items.Count;
    public bool IsReadOnly => false;
    public bool IsFixedSize => false;
    public bool IsSynchronized => false;
    public object SyncRoot => _items;

    public int Add(DBObject value) => _items.Add(value);
    int IList.Add(object value) => _items.Add(value);
    public void Remove(DBObject value) => _items.Remove(value);
    void IList.Remove(object value) => _items.Remove(value);
    public void Clear() => _items.Clear();
    public bool Contains(object value) => _items.Contains(value);
    public int IndexOf(object value) => _items.IndexOf(value);
    public void Insert(int index, object value) => _items.Insert(index, value);
    public void RemoveAt(int index) => _items.RemoveAt(index);
    public void CopyTo(System.Array array, int index) => _items.CopyTo(array, index);
    public IEnumerator GetEnumerator() => _items.GetEnumerator();
  }

  public partial class ObjectIdCollection : IEnumerable
  {
    private readonly List<ObjectId> _ids = new List<ObjectId>();

    public ObjectIdCollection() { }

    public ObjectIdCollection(ObjectId[] ids) { _ids.AddRange(ids); }

    public ObjectId this[int index] => _ids[index];

    public int Count => _ids.Count;

    public int Add(ObjectId id)
    {
      _ids.Add(id);
      return _ids.Count - 1;
    }

    public bool Contains(ObjectId id) => _ids.Contains(id);

    public IEnumerator GetEnumerator() => _ids.GetEnumerator();
  }
}
