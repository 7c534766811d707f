/*
 * Drives the multiple-offset command through its palette event handler and checks what it adds to
 * a new drawing. Each test builds sources with Add, which records their ids in _sources. It then
 * calls Offset with scripted editor answers and an OffsetEventArgs shaped as the palette's
 * Offset_Click builds it. Made<T> reads back only the entities that are not sources. Other tests
 * reach members of MultipleOffset by reflection: the selection filter, the static palette fields,
 * the window-activation handler and the help handler. Parallel runs are off because tests set
 * those static fields and share the application's document collection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using UIforms;
using Xunit;
using Core = Autodesk.AutoCAD.ApplicationServices.Core;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AutoCAD2015.Tests
{
  /// <summary>
  /// The palette is WPF and cannot be made under Mono, so each test starts where it hands over: the
  /// handler that MOF joins to the palette's MultipleOffset event.
  /// </summary>
  public class MultipleOffsetTests : IDisposable
  {
    /// <summary>
    /// Each test instance gets its own drawing; Dispose discards it unsaved, so no entity or layer
    /// leaks into the next test.
    /// </summary>
    private readonly Document _doc = Core.Application.DocumentManager.Add("test.dwg");
    private readonly StringWriter _output = new StringWriter();
    private readonly List<ObjectId> _sources = new List<ObjectId>();

    /// <summary>
    /// Editor messages go to _output so a test can assert on them, as the single-pick test does
    /// with "Cannot offset that object".
    /// </summary>
    public MultipleOffsetTests() { _doc.Editor.Output = _output; }

    public void Dispose() => _doc.CloseAndDiscard();

    private Database Db => _doc.Database;

    private ObjectId Layer(string name)
    {
      using (Transaction tr = Db.TransactionManager.StartTransaction())
      {
        var layers = (LayerTable)tr.GetObject(Db.LayerTableId, OpenMode.ForWrite);
        ObjectId id = layers.Add(new LayerTableRecord { Name = name });
        tr.Commit();
        return id;
      }
    }

    /// <summary>
    /// Every id added here lands in _sources, text included, so Made&lt;T&gt; can tell offsets
    /// apart from sources. A named layer is created on the spot before the entity is placed on it.
    /// </summary>
    private ObjectId Add(Entity entity, string layer = null)
    {
      using (Transaction tr = Db.TransactionManager.StartTransaction())
      {
        var space = (BlockTableRecord)tr.GetObject(Db.CurrentSpaceId, OpenMode.ForWrite);
        if (layer != null) entity.SetLayerId(Layer(layer), true);
        ObjectId id = space.AppendEntity(entity);
        tr.AddNewlyCreatedDBObject(entity, true);
        tr.Commit();
        _sources.Add(id);
        return id;
      }
    }

    /// <summary>What the palette sends when a button is pressed, with the user's later answers.</summary>
    private void Offset(SelectionType type, string answers, string layer, bool deleteSource, params double[] distances)
    {
      // The command reads these answers in order, for example an entity id and then a side point
      // for a single pick.
      _doc.Editor.Input = new StringReader(answers);
      // A new MultipleOffset is bound on each call, by handler name, so every call starts from a
      // fresh instance.
      var handler = (EventHandler<OffsetEventArgs>)Delegate.CreateDelegate(
        typeof(EventHandler<OffsetEventArgs>), new MultipleOffset(), "UIforms_MultipleOffset");
      handler(null, new OffsetEventArgs(type, distances, layer, deleteSource));
    }

    /// <summary>The entities of the given type that the offsets added, in the order they were added.</summary>
    private List<T> Made<T>() where T : Entity
    {
      // Except keeps the space's own order, so results come out in the order they were added.
      // Erased sources are still in _sources and stay excluded.
      using (Transaction tr = Db.TransactionManager.StartTransaction())
      {
        var space = (BlockTableRecord)tr.GetObject(Db.CurrentSpaceId, OpenMode.ForRead);
        return space.Cast<ObjectId>().Except(_sources).Select(id => tr.GetObject(id, OpenMode.ForRead)).OfType<T>().ToList();
      }
    }

    /// <summary>
    /// The numbers come in triples of x, y and bulge, with zero widths. For example 0,0,0, 10,0,1,
    /// 10,10,0 gives three vertices, with a half-circle bulge on the middle vertex.
    /// </summary>
    private static Polyline Polyline(bool closed, params double[] xyb)
    {
      var polyline = new Polyline { Closed = closed };
      for (int i = 0; i < xyb.Length; i += 3)
        polyline.AddVertexAt(polyline.NumberOfVertices, new Point2d(xyb[i], xyb[i + 1]), xyb[i + 2], 0, 0);
      return polyline;
    }

    /// <summary>
    /// Rounding to 9 places hides floating error, and the invariant format keeps the comma
    /// separators unambiguous, giving strings such as "-2,-2,0".
    /// </summary>
    private static string Vertices(Polyline p) => string.Join(" ", Enumerable.Range(0, p.NumberOfVertices).Select(i =>
      FormattableString.Invariant($"{Math.Round(p.GetPoint2dAt(i).X, 9)},{Math.Round(p.GetPoint2dAt(i).Y, 9)},{p.GetBulgeAt(i)}")));

    private static Line HorizontalLine() => new Line(new Point3d(0, 0, 0), new Point3d(100, 0, 0));

    [Theory]
    [InlineData("50,5", 10, 20)]
    [InlineData("50,-5", -10, -20)]
    public void SinglePickOffsetsALineTowardThePickedSide(string side, double y1, double y2)
    {
      // The text is picked first, so the command must report it and then accept the line on the
      // next answer.
      ObjectId text = Add(new DBText { TextString = "no curve" });
      ObjectId line = Add(HorizontalLine());

      Offset(SelectionType.Single, text + "\n" + line + "\n" + side + "\n", "Use Source Layer", false, 10, 20);

      Assert.Contains("Cannot offset that object", _output.ToString());
      var lines = Made<Line>();
      Assert.Equal(new[] { y1, y2 }, lines.Select(l => l.StartPoint.Y));
      Assert.All(lines, l => Assert.Equal(100, l.EndPoint.X - l.StartPoint.X, 9));
    }

    [Fact]
    public void SinglePickInsideACircleShrinksItAndSkipsADistancePastTheCentre()
    {
      // Radius 15 picked inside gives 15-10=5 and 15-5=10, while 15-20 would be negative and is
      // skipped. The order 5, 10 follows the order of the distances.
      ObjectId circle = Add(new Circle(new Point3d(0, 0, 0), Vector3d.ZAxis, 15));

      Offset(SelectionType.Single, circle + "\n3,0\n", "Use Source Layer", false, 10, 20, 5);

      Assert.Equal(new[] { 5.0, 10.0 }, Made<Circle>().Select(c => Math.Round(c.Radius, 9)));
    }

    [Fact]
    public void PreviousSelectionOffsetsEachCurveByEachDistance()
    {
      ObjectId line = Add(HorizontalLine());
      ObjectId circle = Add(new Circle(new Point3d(0, 50, 0), Vector3d.ZAxis, 10));
      // The implied selection is what PreviousSelected acts on; no prompt answers are needed.
      _doc.Editor.SetImpliedSelection(new[] { line, circle });

      Offset(SelectionType.PreviousSelected, "", "Use Source Layer", false, 5, -4);

      Assert.Equal(new[] { 5.0, -4.0 }, Made<Line>().Select(l => l.StartPoint.Y));
      // On the circle, positive 5 gives 10+5=15 and -4 gives 10-4=6.
      Assert.Equal(new[] { 15.0, 6.0 }, Made<Circle>().Select(c => c.Radius));
    }

    [Fact]
    public void AllOffsetsEveryCurveAndSkipsAFailingDistance()
    {
      Add(HorizontalLine());
      // The arc of radius 3 takes +2 to make radius 5, while -4 would give -1 and is skipped,
      // hence Single.
      Add(new Arc(new Point3d(0, 0, 0), 3, 0, Math.PI));
      Add(Polyline(true, 0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0));
      Add(Polyline(false, 0, 0, 0, 10, 0, 1, 10, 10, 0));
      // The 20 by 6 rectangle grows by 2 to y 18..28, but -4 would need a height of 6-8 and is
      // skipped. The 10 by 10 square takes both distances, reaching 4..6 inward.
      Add(Polyline(true, 0, 20, 0, 20, 20, 0, 20, 26, 0, 0, 26, 0));

      Offset(SelectionType.All, "", "Use Source Layer", false, 2, -4);

      Assert.Equal(new[] { 2.0, -4.0 }, Made<Line>().Select(l => l.StartPoint.Y));
      Assert.Equal(5, Made<Arc>().Single().Radius);
      Assert.Equal(new[]
      {
        "-2,-2,0 12,-2,0 12,12,0 -2,12,0", "4,4,0 6,4,0 6,6,0 4,6,0",
        "0,2,0 10,2,1 10,8,0", "0,-4,0 10,-4,1 10,14,0", "-2,18,0 22,18,0 22,28,0 -2,28,0",
      }, Made<Polyline>().Select(Vertices));
    }

    [Fact]
    public void TheSelectionModesTakeOldStylePolylinesAsTheSinglePickDoes()
    {
      Add(new Polyline2d());
      Add(new Polyline3d());
      Add(new DBText { TextString = "no curve" });
      var filter = (SelectionFilter)typeof(MultipleOffset).GetMethod("GetSelectionFilter", BindingFlags.NonPublic | BindingFlags.Instance)
        .Invoke(new MultipleOffset(), null);

      // Of the three entities only the two old-style polylines pass the filter; the text does not.
      Assert.Equal(2, _doc.Editor.SelectAll(filter).Value.Count);
    }

    [Fact]
    public void APaletteHiddenForAWindowWithoutADrawingComesBackButOneTheUserClosedStaysClosed()
    {
      var palette = new PaletteSet("Multiple Offset") { Visible = true };
      // The static palette and its remembered visibility are set directly, as if the palette had
      // been opened and shown.
      typeof(MultipleOffset).GetField("_ps", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, palette);
      typeof(MultipleOffset).GetField("_psVisibilityState", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, true);
      var activated = (DocumentWindowActivatedEventHandler)Delegate.CreateDelegate(typeof(DocumentWindowActivatedEventHandler),
        new MultipleOffset(), "DocumentWindowCollection_DocumentWindowActivated");
      Application.DocumentWindowCollection.DocumentWindowActivated += activated;
      try
      {
        // Activating a window with no drawing hides the palette. Reactivating the drawing restores
        // it only while the remembered state still says visible.
        Application.DocumentWindowCollection.Activate("start page");
        Assert.False(palette.Visible);
        Application.DocumentWindowCollection.Activate(_doc);
        Assert.True(palette.Visible);

        palette.Visible = false;
        Application.DocumentWindowCollection.Activate(_doc);
        Assert.False(palette.Visible);
      }
      finally { Application.DocumentWindowCollection.DocumentWindowActivated -= activated; }
    }

    [Theory]
    [InlineData(SelectionType.All, "Use Source Layer", "Source")]
    [InlineData(SelectionType.All, "Use Current Layer", "Current")]
    [InlineData(SelectionType.All, "Named", "Named")]
    [InlineData(SelectionType.All, "Unknown", "Source")]
    [InlineData(SelectionType.Single, "Use Source Layer", "Source")]
    [InlineData(SelectionType.Single, "Use Current Layer", "Current")]
    [InlineData(SelectionType.Single, "Named", "Named")]
    [InlineData(SelectionType.Single, "Unknown", "Source")]
    public void OffsetsGoOnTheChosenLayer(SelectionType type, string choice, string layer)
    {
      // The line sits on Source while the current layer is Current. "Unknown" names no layer, so
      // the offset falls back to the source layer.
      Db.Clayer = Layer("Current");
      Layer("Named");
      ObjectId line = Add(HorizontalLine(), "Source");

      // For All the command takes the line without a pick; the id and side answers are read by the
      // single pick.
      Offset(type, line + "\n0,1\n", choice, false, 1);

      Assert.Equal(layer, Made<Line>().Single().Layer);
    }

    [Fact]
    public void HelpOpensThePageThatTheBuildPutsBesideTheAssemblysFolder()
    {
      var help = (EventHandler)Delegate.CreateDelegate(typeof(EventHandler), new MultipleOffset(), "_mPalette_HelpRequested");
      TextWriter console = Console.Out;
      var host = new StringWriter();
      Console.SetOut(host);
      // Console is restored in finally so that a throwing handler cannot leave later output
      // redirected.
      try { help(null, EventArgs.Empty); }
      finally { Console.SetOut(console); }

      // The handler writes the path with backslashes, as the host on Windows reads it.
      string page = host.ToString().Trim().Substring("Help: ".Length).Replace('\\', Path.DirectorySeparatorChar);
      Assert.Equal("index.html", Path.GetFileName(page));
      Assert.Contains("Multiple Offset", File.ReadAllText(Path.GetFullPath(page)));
    }

    [Theory]
    [InlineData(SelectionType.All)]
    [InlineData(SelectionType.Single)]
    public void DeleteSourceErasesTheSourceOnlyWhenAnOffsetWasMade(SelectionType type)
    {
      ObjectId line = Add(HorizontalLine());
      // The +2 offset succeeds, so the line is erased. The circle of radius 1 offset by -3 fails,
      // so it survives, and the only offset line is the first one.
      Offset(type, line + "\n0,1\n", "Use Source Layer", true, 2);
      ObjectId circle = Add(new Circle(new Point3d(0, 50, 0), Vector3d.ZAxis, 1));
      _doc.Editor.SetImpliedSelection(new[] { circle });
      Offset(SelectionType.PreviousSelected, "", "Use Source Layer", true, -3);

      Assert.True(line.IsErased);
      Assert.False(circle.IsErased);
      Assert.Single(Made<Line>());
    }
  }
}
