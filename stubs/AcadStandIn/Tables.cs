// Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): tables and table styles,
// with the drawing's default named objects (the table style dictionary with "Standard", the dimension
// style table); only the members the add-ins call. Nothing is rendered: a table is its grid of cells.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
  /// <summary>
  /// Holds each table as a list of rows, a list of columns and a row-by-column grid of cells; the
  /// insert methods add to the lists and the grid together, so the grid stays as many rows as
  /// RowList and as many cells per row as ColumnList. Rows, Columns and Cells read from the table
  /// that built them. A new database starts with a table style dictionary holding "Standard" and a
  /// dimension style table with a "Standard" record.
  /// </summary>
  public enum RowType { UnknownRow = 0, DataRow = 1, TitleRow = 2, HeaderRow = 4 }

  public enum CellAlignment
  {
    TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6,
    BottomLeft = 7, BottomCenter = 8, BottomRight = 9,
  }

  public partial class Database
  {
    public ObjectId NamedObjectsDictionaryId { get; private set; }
    public ObjectId TableStyleDictionaryId { get; private set; }
    public ObjectId Tablestyle { get; set; }
    public ObjectId DimStyleTableId { get; private set; }

    partial void Initialize()
    {
      var namedObjects = new DBDictionary();
      NamedObjectsDictionaryId = AddDBObject(namedObjects);
      TableStyleDictionaryId = namedObjects.SetAt("ACAD_TABLESTYLE", new DBDictionary());
      Tablestyle = ((DBDictionary)TableStyleDictionaryId.GetObject()).SetAt("Standard", new TableStyle());
      DimStyleTableId = AddDBObject(new DimStyleTable());
      ((DimStyleTable)DimStyleTableId.GetObject()).Add(new DimStyleTableRecord { Name = "Standard" });
    }
  }

  public partial class DimStyleTable : SymbolTable { }

  public partial class DimStyleTableRecord : SymbolTableRecord { }

  public partial class TableStyle : DBObject
  {
    private Dictionary<RowType, double> _textHeights = new Dictionary<RowType, double>
    {
      { RowType.TitleRow, 0.25 }, { RowType.HeaderRow, 0.18 }, { RowType.DataRow, 0.18 },
    };

    public double TextHeight(RowType rowType) => _textHeights[rowType];

    public override void CopyFrom(RXObject source) =>
      _textHeights = new Dictionary<RowType, double>(((TableStyle)source)._textHeights);
  }

  /// <summary>Cells, rows, columns and a table's whole grid: each keeps its own style name and alignment.</summary>
  public partial class CellRange
  {
    private readonly Table _table;

    internal CellRange(Table table = null) { _table = table; }

    public string Style { get; set; } = "";
    public CellAlignment? Alignment { get; set; }

    public Cell this[int row, int column] => _table.CellGrid[row][column];
  }

  public partial class Cell : CellRange
  {
    public string TextString { get; set; } = "";
  }

  public partial class Row : CellRange
  {
    public double Height { get; set; }
  }

  public partial class Column : CellRange
  {
    public double Width { get; set; }
  }

  public partial class RowsCollection : IEnumerable<Row>
  {
    private readonly Table _table;

    internal RowsCollection(Table table) { _table = table; }

    public int Count => _table.RowList.Count;
    public Row this[int index] => _table.RowList[index];
    public IEnumerator<Row> GetEnumerator() => _table.RowList.GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
  }

  public partial class ColumnsCollection : IEnumerable<Column>
  {
    private readonly Table _table;

    internal ColumnsCollection(Table table) { _table = table; }

    public int Count => _table.ColumnList.Count;
    public Column this[int index] => _table.ColumnList[index];
    public IEnumerator<Column> GetEnumerator() => _table.ColumnList.GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
  }

  /// <summary>A table starts with one row and one column.</summary>
  public partial class Table : BlockReference
  {
    internal readonly List<Row> RowList = new List<Row> { new Row() };
    internal readonly List<Column> ColumnList = new List<Column> { new Column() };
    internal readonly List<List<Cell>> CellGrid = new List<List<Cell>> { new List<Cell> { new Cell() } };

    public Table() : base(Point3d.Origin, ObjectId.Null)
    {
      Rows = new RowsCollection(this);
      Columns = new ColumnsCollection(this);
      Cells = new CellRange(this);
    }

    public ObjectId TableStyle { get; set; }
    public RowsCollection Rows { get; }
    public ColumnsCollection Columns { get; }
    public CellRange Cells { get; }

    public void InsertRows(int row, double height, int rows)
    {
      for (int i = 0; i < rows; i++)
      {
        RowList.Insert(row, new Row { Height = height });
        CellGrid.Insert(row, ColumnList.Select(c => new Cell()).ToList());
      }
    }

    public void InsertColumns(int col, double width, int columns)
    {
      for (int i = 0; i < columns; i++)
      {
        ColumnList.Insert(col, new Column { Width = width });
        foreach (List<Cell> cells in CellGrid) cells.Insert(col, new Cell());
      }
    }

    /// <summary>New rows take the height, style and alignment of the row inheritFrom and of its cells.</summary>
    public void InsertRowsAndInherit(int index, int inheritFrom, int numRows)
    {
      Row model = RowList[inheritFrom];
      List<Cell> modelCells = CellGrid[inheritFrom];
      for (int i = 0; i < numRows; i++)
      {
        RowList.Insert(index, new Row { Height = model.Height, Style = model.Style, Alignment = model.Alignment });
        CellGrid.Insert(index, modelCells.Select(c => new Cell { Style = c.Style, Alignment = c.Alignment }).ToList());
      }
    }

    public void InsertColumnsAndInherit(int col, int inheritFrom, int numCols)
    {
      Column model = ColumnList[inheritFrom];
      for (int i = 0; i < numCols; i++)
      {
        ColumnList.Insert(col, new Column { Width = model.Width, Style = model.Style, Alignment = model.Alignment });
        foreach (List<Cell> cells in CellGrid)
          cells.Insert(col, new Cell { Style = cells[inheritFrom].Style, Alignment = cells[inheritFrom].Alignment });
      }
    }

    /// <summary>Lays the cells out from the row heights and column widths; nothing is drawn here.</summary>
    public void GenerateLayout() { }

    public override string ToString() => GetType().Name + " layer=" + Layer + " at " + Position + " " + RowList.Count + "x" +
      ColumnList.Count + ": " + string.Join(" | ", CellGrid.Select(r => string.Join(";", r.Select(c => c.TextString))));
  }
}
