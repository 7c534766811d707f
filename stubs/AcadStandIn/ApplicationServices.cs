// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.ApplicationServices): the application,
// its documents and their events; only the members the add-ins call, plus the calls through which
// the example host (or a test) plays the host's part: opening a drawing, running a command, going idle.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
  public abstract partial class Application
  {
    /// <summary>
    /// Only these two variables exist in this stub, both starting at zero, whereas AutoCAD has many
    /// more.
    /// </summary>
    private static readonly Dictionary<string, object> SystemVariables =
      new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
      {
        { "COLORTHEME", (short)0 },
        { "ELEVATION", 0.0 },
      };

    public static DocumentCollection DocumentManager { get; } = new DocumentCollection();

    /// <summary>
    /// Fixed at 24.0 in this stub, whereas AutoCAD reports the version of the running host.
    /// </summary>
    public static Version Version => new Version(24, 0);

    public static bool IsQuiescent => DocumentManager.MdiActiveDocument?.CommandInProgress == null;

    public static event SystemVariableChangedEventHandler SystemVariableChanged;

    public static event EventHandler Idle;

    public static object GetSystemVariable(string name) =>
      SystemVariables.TryGetValue(name, out object value) ? value : throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);

    public static void SetSystemVariable(string name, object value)
    {
      bool changed = !SystemVariables.TryGetValue(name, out object old) || !Equals(old, value);
      SystemVariables[name] = value;
      SystemVariableChanged?.Invoke(null, new SystemVariableChangedEventArgs(name, changed));
    }

    /// <summary>Stand-in only: the host calls this when it has nothing to do, after each command.</summary>
    public static void RaiseIdle() => Idle?.Invoke(null, EventArgs.Empty);

    /// <summary>
    /// Does nothing in this stub, whereas AutoCAD redraws its display here.
    /// </summary>
    public static void UpdateScreen() { }

    /// <summary>
    /// Writes the message to the console instead of showing AutoCAD's modal alert box.
    /// </summary>
    public static void ShowAlertDialog(string message) => Console.WriteLine(message);
  }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
  public abstract partial class Application : Core.Application
  {
  }

  public partial class DocumentCollection : IEnumerable
  {
    private readonly List<Document> _documents = new List<Document>();
    private Document _active;

    public event DocumentCollectionEventHandler DocumentActivated;

    public event DocumentCollectionEventHandler DocumentToBeDestroyed;

    public int Count => _documents.Count;

    public Document MdiActiveDocument
    {
      get => _active;
      set
      {
        if (_active == value) return;
        _active = value;
        HostApplicationServices.WorkingDatabase = value?.Database;
        if (value != null) DocumentActivated?.Invoke(this, new DocumentCollectionEventArgs(value));
      }
    }

    /// <summary>Opens a new empty drawing and makes it the active one.</summary>
    public Document Add(string name)
    {
      var doc = new Document(name);
      _documents.Add(doc);
      MdiActiveDocument = doc;
      return doc;
    }

    /// <summary>Closes a drawing: the documents' events first, then the next drawing becomes active.</summary>
    internal void Close(Document doc)
    {
      DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(doc));
      _documents.Remove(doc);
      if (_active == doc)
      {
        _active = null;
        MdiActiveDocument = _documents.Count > 0 ? _documents[_documents.Count - 1] : null;
        if (_active == null) HostApplicationServices.WorkingDatabase = null;
      }
    }

    public Document GetDocument(Database db) => _documents.Find(d => d.Database == db);

    public IEnumerator GetEnumerator() => _documents.ToArray().GetEnumerator();
  }

  public static class DocumentExtension
  {
    public static void CloseAndDiscard(this Document doc) => Core.Application.DocumentManager.Close(doc);
  }

  public partial class Document
  {
    internal Document(string name)
    {
      Name = name;
      Database = new Database(true, false);
      Editor = new Editor(this);
    }

    public string Name { get; }

    public Database Database { get; }

    public Editor Editor { get; }

    internal string CommandInProgress { get; private set; }

    public event CommandEventHandler CommandWillStart;
    public event CommandEventHandler CommandEnded;
    public event CommandEventHandler CommandCancelled;
    public event CommandEventHandler CommandFailed;
    public event EventHandler ImpliedSelectionChanged;

    /// <summary>
    /// Takes no lock in this stub, whereas AutoCAD locks the document until the returned lock is
    /// disposed.
    /// </summary>
    public DocumentLock LockDocument() => new DocumentLock();

    internal void OnImpliedSelectionChanged() => ImpliedSelectionChanged?.Invoke(this, EventArgs.Empty);

    /// <summary>
    /// Stand-in only: runs a command as the host does, with CommandWillStart before it and
    /// CommandEnded, CommandCancelled (on a cancelled prompt) or CommandFailed (on an error) after it.
    /// </summary>
    public void ExecuteCommand(string globalName, Action body)
    {
      var args = new CommandEventArgs(globalName.ToUpperInvariant());
      CommandInProgress = args.GlobalCommandName;
      CommandWillStart?.Invoke(this, args);
      try
      {
        Editor.Cancelled = false;
        body();
        CommandInProgress = null;
        (Editor.Cancelled ? CommandCancelled : CommandEnded)?.Invoke(this, args);
      }
      catch
      {
        CommandInProgress = null;
        CommandFailed?.Invoke(this, args);
        throw;
      }
    }
  }

  public sealed class DocumentLock : IDisposable
  {
    public void Dispose() { }
  }

  public class DocumentCollectionEventArgs : EventArgs
  {
    public DocumentCollectionEventArgs(Document document) { Document = document; }

    public Document Document { get; }
  }

  public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

  public class CommandEventArgs : EventArgs
  {
    public CommandEventArgs(string globalCommandName) { GlobalCommandName = globalCommandName; }

    public string GlobalCommandName { get; }
  }

  public delegate void CommandEventHandler(object sender, CommandEventArgs e);

  public class SystemVariableChangedEventArgs : EventArgs
  {
    public SystemVariableChangedEventArgs(string name, bool changed)
    {
      Name = name;
      Changed = changed;
    }

    public string Name { get; }
    public bool Changed { get; }
  }

  public delegate void SystemVariableChangedEventHandler(object sender, SystemVariableChangedEventArgs e);
}
