/*
 * Runs the GridLine command end to end with scripted answers and checks the lines, circles and
 * labels left in model space. Run answers the prompts in their order: label, extension, radius,
 * text height, label ends, then point pairs. It ends with *Cancel* so the point loop returns, then
 * reads model space back in stored order. The tests cover each axis and quadrant, label advance
 * and wrap, one-end labels, refused labels and a cancelled drag.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GridLine;
using Xunit;
using Core = Autodesk.AutoCAD.ApplicationServices.Core;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GridLine.Tests
{
  public class GridLineTests
  {
    /// <summary>Runs the GridLine command in a new drawing, answering its prompts, and returns the model space's entities.</summary>
    private static List<Entity> Run(string answers, out string output)
    {
      Document doc = Core.Application.DocumentManager.Add("test.dwg");
      var writer = new StringWriter();
      doc.Editor.Input = new StringReader(answers);
      doc.Editor.Output = writer;
      // The command runs to completion here, consuming the answers until *Cancel* ends the point
      // loop.
      doc.ExecuteCommand("GridLine", GridLineCommands.GridLine);
      output = writer.ToString();
      var entities = new List<Entity>();
      using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
      {
        var blockTable = (BlockTable)tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead);
        var modelSpace = (BlockTableRecord)tr.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForRead);
        foreach (ObjectId id in modelSpace) entities.Add((Entity)tr.GetObject(id, OpenMode.ForRead));
        tr.Commit();
      }
      doc.CloseAndDiscard();
      return entities;
    }

    /// <summary>
    /// Six places absorb the rounding from the Cos and Sin used in the quadrant branches.
    /// </summary>
    private static void AssertPoint(double x, double y, Point3d p)
    {
      Assert.Equal(x, p.X, 6);
      Assert.Equal(y, p.Y, 6);
    }

    [Fact]
    public void TwoLinesWithLabelsAtBothEnds()
    {
      var entities = Run("A\n250\n35\n35\nBoth\n0,0\n1000,0\n0,500\n1000,500\n*Cancel*\n", out _);

      Assert.Equal(10, entities.Count);
      var lines = entities.OfType<Line>().ToList();
      AssertPoint(-250, 0, lines[0].StartPoint);
      AssertPoint(1250, 0, lines[0].EndPoint);
      AssertPoint(-250, 500, lines[1].StartPoint);
      AssertPoint(1250, 500, lines[1].EndPoint);
      var circles = entities.OfType<Circle>().ToList();
      AssertPoint(-285, 0, circles[0].Center);
      AssertPoint(1285, 0, circles[1].Center);
      AssertPoint(-285, 500, circles[2].Center);
      Assert.All(circles, c => Assert.Equal(35, c.Radius));
      var texts = entities.OfType<DBText>().ToList();
      Assert.Equal(new[] { "A", "A", "B", "B" }, texts.Select(t => t.TextString));
      Assert.Equal(circles.Select(c => c.Center), texts.Select(t => t.AlignmentPoint));
      Assert.All(texts, t => Assert.Equal(TextHorizontalMode.TextCenter, t.HorizontalMode));
    }

    [Theory]
    [InlineData(0, 0, 100, 0)] // angle 0
    [InlineData(100, 0, 0, 0)] // pi
    [InlineData(0, 0, 0, 100)] // pi/2
    [InlineData(0, 100, 0, 0)] // 3pi/2
    [InlineData(0, 0, 30, 40)] // first quadrant
    [InlineData(0, 0, -30, 40)] // second
    [InlineData(0, 0, -30, -40)] // third
    [InlineData(0, 0, 30, -40)] // fourth
    public void ExtensionRunsAlongTheLineAndCirclesSitOneRadiusFurther(double x1, double y1, double x2, double y2)
    {
      var entities = Run($"A\n10\n5\n2\nBoth\n{x1},{y1}\n{x2},{y2}\n*Cancel*\n", out _);

      var line = entities.OfType<Line>().Single();
      var circles = entities.OfType<Circle>().ToList();
      // For 30,40 the length is 50 and u is (0.6, 0.8). An extension of 10 then moves the start to
      // (-6,-8), and the circle, 5 further out, goes to (-9,-12).
      double length = Math.Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1));
      Vector3d u = new Vector3d((x2 - x1) / length, (y2 - y1) / length, 0);
      Point3d start = new Point3d(x1, y1, 0), end = new Point3d(x2, y2, 0);
      AssertPoint(start.X - 10 * u.X, start.Y - 10 * u.Y, line.StartPoint);
      AssertPoint(end.X + 10 * u.X, end.Y + 10 * u.Y, line.EndPoint);
      AssertPoint(start.X - 15 * u.X, start.Y - 15 * u.Y, circles[0].Center);
      AssertPoint(end.X + 15 * u.X, end.Y + 15 * u.Y, circles[1].Center);
    }

    [Fact]
    public void LabelsAdvanceAndWrapFromZToA()
    {
      // The label after Z wraps to A, and the numeric label 5 counts up to 6.
      var letters = Run("Z\n10\n5\n2\nBoth\n0,0\n100,0\n0,50\n100,50\n*Cancel*\n", out _);
      Assert.Equal(new[] { "Z", "Z", "A", "A" }, letters.OfType<DBText>().Select(t => t.TextString));

      var numbers = Run("5\n10\n5\n2\nBoth\n0,0\n100,0\n0,50\n100,50\n*Cancel*\n", out _);
      Assert.Equal(new[] { "5", "5", "6", "6" }, numbers.OfType<DBText>().Select(t => t.TextString));
    }

    [Theory]
    [InlineData("Start", -15)]
    [InlineData("End", 115)]
    public void StartOrEndLabelsOnlyThatEnd(string keyword, double centreX)
    {
      var entities = Run($"A\n10\n5\n2\n{keyword}\n0,0\n100,0\n*Cancel*\n", out _);

      AssertPoint(centreX, 0, entities.OfType<Circle>().Single().Center);
      AssertPoint(centreX, 0, entities.OfType<DBText>().Single().AlignmentPoint);
    }

    [Fact]
    public void AnInvalidLabelIsRefusedAndAskedAgain()
    {
      // Lowercase "a" and two-letter "AB" are both refused, so the message appears twice before
      // "C" is taken.
      var entities = Run("a\nAB\nC\n10\n5\n2\nBoth\n0,0\n100,0\n*Cancel*\n", out string output);

      Assert.Equal(2, output.Split(new[] { "Entered Value is Invalid." }, StringSplitOptions.None).Length - 1);
      Assert.Equal("C", entities.OfType<DBText>().First().TextString);
    }

    [Fact]
    public void ACancelledDragAddsNothing()
    {
      // The first point is given and the drag is cancelled, so the line is never appended.
      Assert.Empty(Run("A\n10\n5\n2\nBoth\n0,0\n*Cancel*\n", out _));
    }
  }
}
