// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Windows, .Windows.Data, and the application's
// document windows, UI bindings and help): a palette set keeps its settings and shows nothing, so no WPF
// code runs here; the layer bindings follow the active drawing's layer table. Only the members the add-ins
// call, plus stand-in-only calls through which the host (or a test) raises the windows' events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Windows.Data;
using Core = Autodesk.AutoCAD.ApplicationServices.Core;

namespace Autodesk.AutoCAD.ApplicationServices
{
  public abstract partial class Application
  {
    public static DataBindings UIBindings { get; } = new DataBindings();

    public static DocumentWindowCollection DocumentWindowCollection { get; } = new DocumentWindowCollection();

    /// <summary>The host opens the help file at the topic; here it only says so.</summary>
    public static void InvokeHelp(string fileName, string topic) =>
      Console.WriteLine("Help: " + fileName + (topic == null ? "" : " #" + topic));
  }

  public partial class DocumentWindowCollection
  {
    internal DocumentWindowCollection() { }

    public event DocumentWindowActivatedEventHandler DocumentWindowActivated;

    /// <summary>Stand-in only: a window comes to the front, a drawing's (its Document) or another (such as a start page).</summary>
    public void Activate(object document) =>
      DocumentWindowActivated?.Invoke(this, new DocumentWindowActivatedEventArgs(new DocumentWindow(document)));
  }

  public class DocumentWindowActivatedEventArgs : EventArgs
  {
    public DocumentWindowActivatedEventArgs(DocumentWindow window) { DocumentWindow = window; }

    public DocumentWindow DocumentWindow { get; }
  }

  public delegate void DocumentWindowActivatedEventHandler(object sender, DocumentWindowActivatedEventArgs e);
}

namespace Autodesk.AutoCAD.Windows
{
  public partial class DocumentWindow
  {
    internal DocumentWindow(object document) { Document = document; }

    public object Document { get; }
  }

  [Flags]
  public enum DockSides { None = 0, Left = 4096, Top = 8192, Right = 16384, Bottom = 32768 }

  public enum StateEventIndex { Hide = 0, Show = 1 }

  /// <summary>A palette set keeps what it is given; Visible only records the wish to show it.</summary>
  public partial class PaletteSet
  {
    public PaletteSet(string name) : this(name, Guid.Empty) { }

    public PaletteSet(string name, Guid toolId) { Name = name; }

    public string Name { get; }
    public System.Drawing.Icon Icon { get; set; }
    public System.Drawing.Size MinimumSize { get; set; }
    public System.Drawing.Size Size { get; set; }
    public bool Visible { get; set; }
    public DockSides Dock { get; set; }

    public event PaletteSetHelpEventHandler Help;
    public event PaletteActivatedEventHandler PaletteActivated;
    public event PaletteSetStateEventHandler StateChanged;

    public Palette AddVisual(string name, System.Windows.Media.Visual control) => new Palette(name);

    /// <summary>Stand-in only: the user asks for the palette set's help.</summary>
    public void RaiseHelp() => Help?.Invoke(this, new PaletteSetHelpEventArgs());

    /// <summary>Stand-in only: the user brings a palette (tab) to the front.</summary>
    public void RaisePaletteActivated(Palette palette) =>
      PaletteActivated?.Invoke(this, new PaletteActivatedEventArgs(palette));

    /// <summary>Stand-in only: the palette set is shown or hidden.</summary>
    public void RaiseStateChanged(StateEventIndex state) =>
      StateChanged?.Invoke(this, new PaletteSetStateEventArgs(state));
  }

  public partial class Palette
  {
    internal Palette(string name) { Name = name; }

    public string Name { get; }
  }

  public class PaletteSetHelpEventArgs : EventArgs { }

  public delegate void PaletteSetHelpEventHandler(object sender, PaletteSetHelpEventArgs e);

  public class PaletteActivatedEventArgs : EventArgs
  {
    public PaletteActivatedEventArgs(Palette activated) { Activated = activated; }

    public Palette Activated { get; }
  }

  public delegate void PaletteActivatedEventHandler(object sender, PaletteActivatedEventArgs e);

  public class PaletteSetStateEventArgs : EventArgs
  {
    public PaletteSetStateEventArgs(StateEventIndex newState) { NewState = newState; }

    public StateEventIndex NewState { get; }
  }

  public delegate void PaletteSetStateEventHandler(object sender, PaletteSetStateEventArgs e);
}

namespace Autodesk.AutoCAD.Windows.Data
{
  public partial class DataBindings
  {
    internal DataBindings() { }

    public DataItemCollections Collections { get; } = new DataItemCollections();
  }

  public partial class DataItemCollections
  {
    internal DataItemCollections() { }

    public DataItemCollection Layers { get; } = new DataItemCollection(db => db.LayerTableId);
  }

  /// <summary>
  /// The records of one symbol table of the active drawing, each an item with a "Name" property. The host
  /// raises CollectionChanged as the table changes; the stand-in looks for added, removed or renamed
  /// records when the host goes idle (after each command) and when another drawing becomes active.
  /// </summary>
  public partial class DataItemCollection : IEnumerable<ICustomTypeDescriptor>, INotifyCollectionChanged
  {
    private readonly Func<Database, ObjectId> _tableId;
    private List<string> _names = new List<string>();

    internal DataItemCollection(Func<Database, ObjectId> tableId)
    {
      _tableId = tableId;
      Core.Application.Idle += (sender, e) => Look();
      Core.Application.DocumentManager.DocumentActivated += (sender, e) => Look();
    }

    public event NotifyCollectionChangedEventHandler CollectionChanged;

    public int Count => Items().Count();

    private IEnumerable<Item> Items()
    {
      Database db = Core.Application.DocumentManager.MdiActiveDocument?.Database;
      if (db == null) return Enumerable.Empty<Item>();
      return ((SymbolTable)_tableId(db).GetObject()).Cast<ObjectId>().Select(id => new Item(id));
    }

    private void Look()
    {
      List<string> names = Items().Select(item => item.Name).ToList();
      if (names.SequenceEqual(_names)) return;
      _names = names;
      CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }

    public IEnumerator<ICustomTypeDescriptor> GetEnumerator() => Items().GetEnumerator();

    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

    internal sealed class Item : CustomTypeDescriptor
    {
      private readonly ObjectId _id;

      public Item(ObjectId id) { _id = id; }

      public string Name => ((SymbolTableRecord)_id.GetObject()).Name;

      public override PropertyDescriptorCollection GetProperties() => TypeDescriptor.GetProperties(this, true);

      public override object GetPropertyOwner(PropertyDescriptor pd) => this;
    }
  }
}
