/*
 * Adds an AutoCAD command, MOF, that shows a palette for offsetting curves by several distances at
 * once. The palette is built once and kept in static fields, and application events keep it in
 * step with the layer list and the colour theme. It is also hidden while the active window has no
 * document. When the palette raises its offset event, the handler either picks one curve and runs
 * OffsetJig, where the cursor picks the side, or offsets every curve in a filtered selection by
 * the distances exactly as given. In both paths the offset curves are created outside the database
 * and appended to the current space inside a transaction.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Media;
using AutoCAD2015.Properties;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using UIforms;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Core = Autodesk.AutoCAD.ApplicationServices.Core;

namespace AutoCAD2015
{
  public class MultipleOffset
  {
    /// <summary>
    /// The palette objects and visibility flags are static, so every call to the command reuses the
    /// same palette.
    /// </summary>
    private static PaletteSet _ps;
    private static MOffsetPalette _mPalette;
    private static bool _psVisibilityState;
    /// <summary>
    /// True only while the palette is hidden because a window without a document was activated, so
    /// that the next document window knows to restore the saved visibility.
    /// </summary>
    private static bool _psHiddenForWindow;

    [CommandMethod("MALI", "MOF", null, CommandFlags.Modal, null, "index.html", null)]
    public void Mof()
    {
      // Only the first run builds the palette and subscribes to the events; later runs just show
      // it again.
      if (_ps == null)
      {
        _ps = new PaletteSet("Multiple Offset")
        {
          Icon = Resources.Light_16, MinimumSize = new System.Drawing.Size(220, 230)
        };

        _mPalette = new MOffsetPalette(Converter.StringToDistance);
        _mPalette.HelpRequested += _mPalette_HelpRequested;

        _ps.Help += _mPalette_HelpRequested;
        _ps.AddVisual("Multiple Offset", _mPalette);
        _ps.Size = new System.Drawing.Size(_ps.Size.Width + 1, _ps.Size.Height + 1); // necessary to fix the grid size

        // The layer list is filled once here, and the CollectionChanged handler below rebuilds it
        // whenever the layer collection changes.
        SetLayerList();

        Application.UIBindings.Collections.Layers.CollectionChanged += (sender, args) => SetLayerList();
        Core.Application.SystemVariableChanged += Application_SystemVariableChanged;
        Application.DocumentWindowCollection.DocumentWindowActivated +=
          DocumentWindowCollection_DocumentWindowActivated;

        _mPalette.MultipleOffset += UIforms_MultipleOffset;
        // The theme is applied once at creation; after that it changes only when the COLORTHEME
        // variable changes.
        SetBackgroundColor();
      }

      _ps.Visible = true;
      _psVisibilityState = true;
    }


    /// <summary>
    /// Reads each layer's "Name" through its property descriptors and passes the full list to the
    /// palette, which replaces the list on every call.
    /// </summary>
    private void SetLayerList()
    {
      var layerDataCollection = Application.UIBindings.Collections.Layers;
      var layerNames = new List<string>(layerDataCollection.Count);
      layerNames.AddRange(
        layerDataCollection.Select(layer => (string) layer.GetProperties()["Name"].GetValue(layer)));

      _mPalette.SetLayers(layerNames);
    }


    private void DocumentWindowCollection_DocumentWindowActivated(object sender,
                                                                  DocumentWindowActivatedEventArgs e)
    {
      // If there is no active document, store the PaletteSet visibility state and hide it; the
      // state is restored only by the next document window, so a palette the user closed stays closed.
      if (!(e.DocumentWindow.Document is Document))
      {
        _psVisibilityState = _ps.Visible;
        _ps.Visible = false;
        _psHiddenForWindow = true;
        return;
      }
      // A palette the user had open before a document-less window is shown again; if nothing was
      // hidden, the current visibility is left alone.
      if (_psHiddenForWindow) _ps.Visible = _psVisibilityState;
      _psHiddenForWindow = false;
    }


    private void _mPalette_HelpRequested(object sender, EventArgs e)
    {
      // GetDirectoryName returns null for a root path, and in that case no help is opened.
      string assemblyPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
      if (assemblyPath != null)
      {
        // The help page is looked for one folder above the assembly's folder, in Help\index.html.
        Application.InvokeHelp(Path.GetFullPath(Path.Combine(assemblyPath, @"..\Help\index.html")), null);
      }
    }


    private void Application_SystemVariableChanged(object sender, SystemVariableChangedEventArgs e)
    {
      // Other system variables, and notifications where the value did not actually change, are
      // ignored.
      if (e.Name == "COLORTHEME" && e.Changed) SetBackgroundColor();
    }


    private void UIforms_MultipleOffset(object sender, OffsetEventArgs e)
    {
      // Only the Single branch lets the user choose a side; the two selection branches pass the
      // distances unchanged, so each distance's sign decides the side.
      switch (e.SelectionType)
      {
        case SelectionType.Single:
          OffsetObject(e.Distances, e.OffsetLayer, e.DeleteSource);
          break;
        case SelectionType.PreviousSelected:
          PromptSelectionResult ss = Core.Application.DocumentManager.MdiActiveDocument.Editor.GetSelection(
            GetSelectionFilter());
          // A cancelled or empty selection returns a status other than OK, and nothing is offset.
          if (ss.Status == PromptStatus.OK)
          {
            OffsetObjects(ss.Value, e.Distances, e.OffsetLayer, e.DeleteSource);
          }
          break;
        case SelectionType.All:
          PromptSelectionResult allSs = Core.Application.DocumentManager.MdiActiveDocument.Editor.SelectAll(
            GetSelectionFilter());
          if (allSs.Status == PromptStatus.OK)
          {
            OffsetObjects(allSs.Value, e.Distances, e.OffsetLayer, e.DeleteSource);
          }
          break;
      }
    }


    private static void SetBackgroundColor()
    {
      // A COLORTHEME value of 1 gives the light theme; any other value gives the dark theme.
      Theme colourTheme = ((short) Core.Application.GetSystemVariable("COLORTHEME") == 1)
                            ? Theme.Light
                            : Theme.Dark;

      _mPalette.SetTheme(colourTheme);
    }


    private void OffsetObject(IList<double> offsetDistancesList, string offsetLayer, bool deleteSource)
    {
      Document doc = Core.Application.DocumentManager.MdiActiveDocument;
      Editor ed = doc.Editor;

      PromptEntityOptions ename = new PromptEntityOptions("\nSelect object to offset: ");
      ename.SetRejectMessage("\nCannot offset that object");
      // The second argument asks for an exact class match, so only entities of exactly these types
      // can be picked.
      ename.AddAllowedClass(typeof(Circle), true);
      ename.AddAllowedClass(typeof(Line), true);
      ename.AddAllowedClass(typeof(Xline), true);
      ename.AddAllowedClass(typeof(Polyline), true);
      ename.AddAllowedClass(typeof(Polyline2d), true);
      ename.AddAllowedClass(typeof(Polyline3d), true);
      ename.AddAllowedClass(typeof(Arc), true);
      ename.AddAllowedClass(typeof(Ray), true);
      ename.AddAllowedClass(typeof(Spline), true);
      ename.AddAllowedClass(typeof(Ellipse), true);

      PromptEntityResult entRes = ed.GetEntity(ename);

      if (entRes.Status == PromptStatus.OK)
      {
        // The jig resolves the target layer itself and owns the offset curves from here on.
        OffsetJig jig = new OffsetJig(entRes.ObjectId, offsetDistancesList, offsetLayer);
        jig.StartJig(deleteSource);
      }
    }


    private void OffsetObjects(SelectionSet ss, IList<double> offsetDistancesList, string offsetLayer,
                               bool deleteSource)
    {
      Document doc = Core.Application.DocumentManager.MdiActiveDocument;
      Database db = doc.Database;
      Editor ed = doc.Editor;
      try
      {
        // One transaction covers the whole selection. If anything throws, the catch below runs
        // before Commit, so none of the curves are kept.
        using (Transaction tr = db.TransactionManager.StartTransaction())
        {
          using (doc.LockDocument())
          {
            BlockTableRecord currSpace = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite) as BlockTableRecord;
            if (currSpace == null)
            {
              // Leaving here skips Commit, so the using block disposes the transaction and nothing
              // is written.
              return;
            }

            foreach (SelectedObject obj in ss)
            {
              // Offsets single curve
              Curve c = tr.GetObject(obj.ObjectId, OpenMode.ForRead) as Curve;
              // Each distance that succeeds adds its own collection. Distances for which
              // GetOffsetCurves throws are skipped silently.
              List<DBObjectCollection> offsetDbObjectCollection = new List<DBObjectCollection>();
              if (c != null)
              {
                foreach (double offsetDistance in offsetDistancesList)
                {
                  try
                  {
                    offsetDbObjectCollection.Add(c.GetOffsetCurves(offsetDistance));
                  }
                  catch (System.Exception)
                  {
                  }

                  // Deletes source
                  if (deleteSource && offsetDbObjectCollection.Count > 0 && !c.IsErased)
                  {
                    c.UpgradeOpen();
                    c.Erase(true);
                  }
                }
              }

              // Sets layer of offset curve
              ObjectId? layerId = null;
              switch (offsetLayer)
              {
                case "Use Source Layer": break;
                case "Use Current Layer":
                  layerId = db.Clayer;
                  break;
                default:
                  LayerTable layerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead) as LayerTable;
                  if (layerTable != null && layerTable.Has(offsetLayer))
                  {
                    layerId = layerTable[offsetLayer];
                  }
                  break;
              }

              // Appends offset curves to drawing
              foreach (DBObjectCollection offsetCurves in offsetDbObjectCollection)
              {
                foreach (Entity ent in offsetCurves)
                {
                  if (layerId != null)
                  {
                    // Passing true also applies the layer to subentities.
                    ent.SetLayerId(layerId.Value, true);
                  }
                  currSpace.AppendEntity(ent);
                  tr.AddNewlyCreatedDBObject(ent, true);
                }
              }
            }
          }
          tr.Commit();
          ed.WriteMessage("\n");
        }
      }
      catch (System.Exception exception)
      {
        ed.WriteMessage("Error: " + exception.Message);
      }
    }


    private SelectionFilter GetSelectionFilter()
    {
      // Filter for object types
      TypedValue[] selTypes = new TypedValue[1];
      // DXF type names must match the classes allowed in the single-pick prompt so both modes
      // accept the same curves; old-style 2D and 3D polylines are both POLYLINE.
      selTypes.SetValue(
        new TypedValue((int) DxfCode.Start,
                       "CIRCLE,LINE,XLINE,LWPOLYLINE,POLYLINE,ARC,RAY,SPLINE,ELLIPSE"), 0);
      return new SelectionFilter(selTypes);
    }
  }


  /// <summary>
  /// Drags a preview of one curve's offsets, showing them on whichever side of the curve the cursor
  /// is on. On OK it appends the curves it previewed last.
  /// </summary>
  internal class OffsetJig : DrawJig
  {
    private readonly ObjectId _baseCurveId;
    private readonly IList<double> _distancesList;
    /// <summary>
    /// Starts at the origin, so the first sample is taken even if the cursor has not moved.
    /// </summary>
    private Point3d _currPoint = Point3d.Origin;
    private Curve _baseCurve;
    /// <summary>
    /// Null until the first sample. True means the cursor is on the side that positive offset
    /// distances give.
    /// </summary>
    private bool? _currDirection;
    private ObjectId? _layerId;

    /// <summary>
    /// Holds the curves from the latest preview, one collection per distance that succeeded. They
    /// are not in the database until StartJig appends them.
    /// </summary>
    private readonly List<DBObjectCollection> _offsetDbObjectCollection = new List<DBObjectCollection>();


    public OffsetJig(ObjectId baseCurveId, IList<double> distancesList, string offsetLayer)
    {
      _baseCurveId = baseCurveId;
      _distancesList = distancesList;
      Database db = Core.Application.DocumentManager.MdiActiveDocument.Database;


      switch (offsetLayer)
      {
        case "Use Source Layer":
          break;
        case "Use Current Layer":
          // As in OffsetObjects, a null _layerId keeps the layer the offset curves are created
          // with.
          _layerId = db.Clayer;
          break;
        default:
          using (Transaction tr = db.TransactionManager.StartTransaction())
          {
             LayerTable layerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead) as LayerTable;
            if (layerTable != null && layerTable.Has(offsetLayer))
            {
             _layerId = layerTable[offsetLayer];
            }
          }
          break;
      }
    }


    public void StartJig(bool deleteSource)
    {
      Document doc = Core.Application.DocumentManager.MdiActiveDocument;
      Database db = doc.Database;
      Editor ed = doc.Editor;
      try
      {
        using (Transaction tr = db.TransactionManager.StartTransaction())
        {
          _baseCurve = tr.GetObject(_baseCurveId, OpenMode.ForRead) as Curve;
          if (_baseCurve != null)
          {
            // The source stays highlighted while the user drags and is unhighlighted below,
            // whether the drag is accepted or cancelled.
            _baseCurve.Highlight();
            // Starts jig
            if (ed.Drag(this).Status == PromptStatus.OK)
            {
              using (doc.LockDocument())
              {
                BlockTableRecord currSpace = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite) as BlockTableRecord;
                if (currSpace == null)
                {
                  // Returning here skips Commit, so the transaction is abandoned and the previewed
                  // curves are neither added nor disposed.
                  return;
                }

                // Appends offset curves to drawing
                foreach (DBObjectCollection offsetCurves in _offsetDbObjectCollection)
                {
                  foreach (Entity ent in offsetCurves)
                  {
                    if (_layerId != null)
                    {
                      ent.SetLayerId(_layerId.Value, true);
                    }
                    currSpace.AppendEntity(ent);
                    tr.AddNewlyCreatedDBObject(ent, true);
                  }
                }

                // Deletes source
                if (deleteSource && _offsetDbObjectCollection.Count > 0)
                {
                  _baseCurve.UpgradeOpen();
                  _baseCurve.Erase(true);
                }
              }
            }
            else
            {
              // After a cancelled drag the preview curves never enter the database, so they are
              // disposed here.
              DisposeCurves(_offsetDbObjectCollection);
            }
            _baseCurve.Unhighlight();
          }
          ed.WriteMessage("\n");
          // Commit runs after a cancel too; in that case the transaction only read the curve, so
          // nothing changes.
          tr.Commit();
        }
      }
      catch (System.Exception exception)
      {
        ed.WriteMessage(exception.Message);
      }
    }


    protected override SamplerStatus Sampler(JigPrompts prompts)
    {
      JigPromptPointOptions jigOptions = new JigPromptPointOptions("\nSpecify point on side to offset:");

      PromptPointResult pPtRes = prompts.AcquirePoint(jigOptions);

      if (pPtRes.Status != PromptStatus.OK)
      {
        return SamplerStatus.Cancel;
      }

      // Moves shorter than 0.001 drawing units are treated as no movement.
      if (pPtRes.Value.DistanceTo(_currPoint) < 0.001)
      {
        return SamplerStatus.NoChange;
      }

      _currPoint = pPtRes.Value;

      bool isPositiveOffset = IsPositiveOffset();
      // The preview is redrawn only when the cursor crosses to the other side of the curve, not on
      // every move.
      if (_currDirection != null && _currDirection.Value == isPositiveOffset)
      {
        return SamplerStatus.NoChange;
      }

      _currDirection = isPositiveOffset;
      return SamplerStatus.OK;
    }


    protected override bool WorldDraw(WorldDraw draw)
    {
      // The collection is rebuilt on every redraw from the current side, so after Drag returns OK
      // it holds exactly the curves last previewed; StartJig appends these same objects rather
      // than computing them again. The curves of the previous preview are not in the database and
      // are disposed.
      DisposeCurves(_offsetDbObjectCollection);
      _offsetDbObjectCollection.Clear();
      // Before the first sample, direction is -1. For example, distances {1, 2.5} on the positive
      // side give offsets of 1 and 2.5, and on the other side give -1 and -2.5.
      int direction = _currDirection != null && _currDirection.Value ? 1 : -1;
      foreach (double offsetDistance in _distancesList)
      {
        try
        {
          _offsetDbObjectCollection.Add(_baseCurve.GetOffsetCurves(offsetDistance * direction));
        } catch (System.Exception){   }
      }

      foreach (DBObjectCollection offsetCurves in _offsetDbObjectCollection)
      {
        foreach (Entity ent in offsetCurves)
        {
          // The layer is set without subentities, only so the preview draws with the target
          // layer's properties.
          if (_layerId != null) ent.SetLayerId(_layerId.Value, false);
          draw.Geometry.Draw(ent);
        }
      }

      return true;
    }


    /// <summary>
    /// Finds the cursor's side by making two trial offsets, 0.0001 each way, and checking which one
    /// is nearer the cursor. For example, if the cursor is 5 units from the curve on the positive
    /// side, the distances come out as 4.9999 and 5.0001, so the result is positive.
    /// </summary>
    private bool IsPositiveOffset()
    {
      DBObjectCollection positiveOffsetDbObjectCollection = _baseCurve.GetOffsetCurves(0.0001);
      DBObjectCollection negativeOffsetDbObjectCollection = _baseCurve.GetOffsetCurves(-0.0001);
      if (positiveOffsetDbObjectCollection.Count == 0 || negativeOffsetDbObjectCollection.Count == 0)
      {
        DisposeCurves(new[] { positiveOffsetDbObjectCollection, negativeOffsetDbObjectCollection });
        // If either trial offset yields no curve, the sides cannot be compared, and positive is
        // assumed.
        return true;
      }
      // Only the first curve of each trial offset is measured, extended to its full length so the
      // nearest point is not cut off at an end.
      double positiveDistanceTo = ((Curve) positiveOffsetDbObjectCollection[0]).GetClosestPointTo(_currPoint, true).DistanceTo(_currPoint);
      double negativeDistanceTo = ((Curve) negativeOffsetDbObjectCollection[0]).GetClosestPointTo(_currPoint, true).DistanceTo(_currPoint);
      DisposeCurves(new[] { positiveOffsetDbObjectCollection, negativeOffsetDbObjectCollection });
      // When the two distances are equal, the positive side is chosen.
      return positiveDistanceTo <= negativeDistanceTo;
    }


    /// <summary>
    /// Disposes curves that were made but not added to the drawing, and their collections.
    /// </summary>
    private static void DisposeCurves(IEnumerable<DBObjectCollection> collections)
    {
      // Callers pass either the jig's preview list or a two-element array holding the trial
      // offsets.
      foreach (DBObjectCollection collection in collections)
      {
        foreach (DBObject obj in collection) obj.Dispose();
        collection.Dispose();
      }
    }
  }
}
