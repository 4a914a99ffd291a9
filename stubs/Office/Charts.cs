// Stand-in for the chart objects the add-in reaches: the presentation program's chart and its
// chart data, the spreadsheet program's workbook behind it (Microsoft.Office.Interop.Excel) and
// the older chart program's data sheet (Microsoft.Office.Interop.Graph). The data lives in an
// in-memory grid of cells.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

// The example host shows a chart's and a Graph's cells, as the host program shows its own objects.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Host")]

namespace Microsoft.Office.Interop.PowerPoint
{
    public class Chart
    {
        internal Chart() { ChartData = new ChartData(this); }
        public ChartData ChartData { get; }
        public SeriesCollection SeriesCollection { get; } = new SeriesCollection();
        public string SourceData { get; private set; } = "";
        public int PlotBy { get; set; } = 2;
        /// <summary>
        /// PlotBy is ignored and the series are left as they were, whereas the host's SetSourceData
        /// also applies PlotBy and rebuilds the series from the new range.
        /// </summary>
        public void SetSourceData(string Source, object PlotBy = null) { SourceData = Source; }
        public void Refresh() { }
    }

    public class ChartData
    {
        private readonly Chart _chart;
        internal ChartData(Chart chart) { _chart = chart; }
        public object Workbook { get; } = new Microsoft.Office.Interop.Excel.Workbook();
        /// <summary>The cells of the workbook's first sheet, which the chart plots.</summary>
        internal Dictionary<Tuple<int, int>, object> Cells { get { return ((Microsoft.Office.Interop.Excel.Workbook)Workbook).Worksheets.Items[0].Values; } }
        public bool IsLinked { get { return false; } }
        /// <summary>
        /// Does nothing here, and Workbook can be used at once; the host gives the chart's workbook
        /// only after Activate has opened it.
        /// </summary>
        public void Activate() { }
        public void ActivateChartDataWindow() { }
        public void BreakLink() { }
    }

    public class SeriesCollection : IEnumerable
    {
        private readonly List<Series> _items = new List<Series>();
        public int Count { get { return _items.Count; } }
        /// <summary>
        /// Only a number works here, since a series name makes Convert.ToInt32 throw; the host also
        /// finds a series by its name.
        /// </summary>
        public Series this[object index] { get { return _items[Convert.ToInt32(index) - 1]; } }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
        public Series NewSeries() { var s = new Series(this) { Name = "Series" + (_items.Count + 1) }; _items.Add(s); return s; }
        internal void Remove(Series s) { _items.Remove(s); }
    }

    public class Series
    {
        private readonly SeriesCollection _owner;
        internal Series(SeriesCollection owner) { _owner = owner; }
        public string Name { get; set; }
        public void Delete() { _owner.Remove(this); }
    }
}

namespace Microsoft.Office.Interop.Excel
{
    public enum XlWindowState { xlMaximized = -4137, xlMinimized = -4140, xlNormal = -4143 }

    public class Application
    {
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;
        public bool Visible { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public void Quit() { }
    }

    public class Workbook
    {
        public Workbook() { Worksheets = new Sheets(this); Worksheets.Items.Add(new Worksheet(this, "Sheet1")); }
        public Application Application { get; } = new Application();
        public Sheets Worksheets { get; }
        public void Close(object SaveChanges = null) { }
    }

    public class Sheets : IEnumerable
    {
        private readonly Workbook _wb;
        internal readonly List<Worksheet> Items = new List<Worksheet>();
        internal Sheets(Workbook wb) { _wb = wb; }
        public int Count { get { return Items.Count; } }
        public object this[object index] { get { return index is string s ? Items.First(w => w.Name == s) : Items[Convert.ToInt32(index) - 1]; } }
        public IEnumerator GetEnumerator() { return Items.GetEnumerator(); }
    }

    /// <summary>A sheet: a grid of values addressed from (1,1).</summary>
    public class Worksheet
    {
        internal const int MaxRows = 1048576, MaxColumns = 16384;
        internal readonly Dictionary<Tuple<int, int>, object> Values = new Dictionary<Tuple<int, int>, object>();

        internal Worksheet(Workbook wb, string name) { Parent = wb; Name = name; ListObjects = new ListObjects(this); }
        public Workbook Parent { get; }
        public string Name { get; set; }
        public bool DisplayRightToLeft { get; set; }
        public ListObjects ListObjects { get; }
        public Range Cells { get { return new Range(this, 1, 1, MaxRows, MaxColumns); } }
        public Range Rows { get { return Cells.Rows; } }
        public Range Columns { get { return Cells.Columns; } }

        public Range Range(object Cell1, object Cell2 = null)
        {
            Range a = Cell1 as Range ?? Excel.Range.Parse(this, Convert.ToString(Cell1));
            if (Cell2 == null) return a;
            Range b = Cell2 as Range ?? Excel.Range.Parse(this, Convert.ToString(Cell2));
            return new Range(this, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.LastRow, b.LastRow), Math.Max(a.LastColumn, b.LastColumn));
        }
    }

    /// <summary>A block of cells of a sheet, seen as cells, as rows or as columns.</summary>
    public class Range : IEnumerable
    {
        private readonly Worksheet _sheet;
        private readonly int _kind; // 0 cells, 1 rows, 2 columns

        internal Range(Worksheet sheet, int row, int column, int lastRow, int lastColumn, int kind = 0)
        {
            _sheet = sheet; Row = row; Column = column; LastRow = lastRow; LastColumn = lastColumn; _kind = kind;
        }

        public int Row { get; }
        public int Column { get; }
        internal int LastRow { get; }
        internal int LastColumn { get; }
        public Worksheet Worksheet { get { return _sheet; } }

        public int Count
        {
            get { return _kind == 1 ? LastRow - Row + 1 : _kind == 2 ? LastColumn - Column + 1 : (LastRow - Row + 1) * (LastColumn - Column + 1); }
        }

        public Range Rows { get { return new Range(_sheet, Row, Column, LastRow, LastColumn, 1); } }
        public Range Columns { get { return new Range(_sheet, Row, Column, LastRow, LastColumn, 2); } }
        public Range Cells { get { return new Range(_sheet, Row, Column, LastRow, LastColumn); } }

        /// <summary>The cell at (row, column) counted from this block's first cell; with one index, that row or column.</summary>
        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int a = Convert.ToInt32(RowIndex);
                if (ColumnIndex == null && _kind == 1) return new Range(_sheet, Row + a - 1, Column, Row + a - 1, LastColumn);
                if (ColumnIndex == null && _kind == 2) return new Range(_sheet, Row, Column + a - 1, LastRow, Column + a - 1);
                int c = ColumnIndex == null ? 1 : Convert.ToInt32(ColumnIndex);
                return new Range(_sheet, Row + a - 1, Column + c - 1, Row + a - 1, Column + c - 1);
            }
        }

        /// <summary>Deletes the block's cells; the cells to the right (whole columns) or below move up.</summary>
        public void Delete(object Shift = null)
        {
            // Shift is ignored: whole columns move left and any other block moves up, whereas the
            // spreadsheet program follows Shift when it is given.
            bool columns = _kind == 2 || (Row == 1 && LastRow == Worksheet.MaxRows);
            var moved = new Dictionary<Tuple<int, int>, object>();
            foreach (KeyValuePair<Tuple<int, int>, object> kv in _sheet.Values)
            {
                int r = kv.Key.Item1, c = kv.Key.Item2;
                if (Contains(kv.Key)) continue;
                if (columns && c > LastColumn && r >= Row && r <= LastRow) c -= LastColumn - Column + 1;
                else if (!columns && r > LastRow && c >= Column && c <= LastColumn) r -= LastRow - Row + 1;
                moved[Tuple.Create(r, c)] = kv.Value;
            }
            _sheet.Values.Clear();
            foreach (KeyValuePair<Tuple<int, int>, object> kv in moved) _sheet.Values[kv.Key] = kv.Value;
        }

        public object Value
        {
            // Reads only the block's first cell; the spreadsheet program gives a two-dimensional
            // array for a block of several cells.
            get
            {
                object v;
                return _sheet.Values.TryGetValue(Tuple.Create(Row, Column), out v) ? v : null;
            }
            set
            {
                // Stores the value itself in every cell, up to 10001 rows by 1001 columns, so an
                // array lands whole in each cell; the spreadsheet program spreads an array's
                // elements over the block.
                for (int r = Row; r <= Math.Min(LastRow, Row + 10000); r++)
                    for (int c = Column; c <= Math.Min(LastColumn, Column + 1000); c++)
                        if (value == null) _sheet.Values.Remove(Tuple.Create(r, c)); else _sheet.Values[Tuple.Create(r, c)] = value;
            }
        }

        /// <summary>
        /// Same as Value here; the spreadsheet program's Value2 gives dates and currency as plain
        /// numbers.
        /// </summary>
        public object Value2 { get { return Value; } set { Value = value; } }
        public string Text { get { return Convert.ToString(Value); } }

        public string Address
        {
            get { return "$" + Letters(Column) + "$" + Row + (LastRow != Row || LastColumn != Column ? ":$" + Letters(LastColumn) + "$" + LastRow : ""); }
        }

        public void Clear() { foreach (var k in _sheet.Values.Keys.Where(Contains).ToList()) _sheet.Values.Remove(k); }
        public void ClearContents() { Clear(); }
        private bool Contains(Tuple<int, int> k) { return k.Item1 >= Row && k.Item1 <= LastRow && k.Item2 >= Column && k.Item2 <= LastColumn; }

        public IEnumerator GetEnumerator()
        {
            for (int r = Row; r <= Math.Min(LastRow, Row + 10000); r++)
                for (int c = Column; c <= Math.Min(LastColumn, Column + 1000); c++)
                    yield return new Range(_sheet, r, c, r, c);
        }

        private static string Letters(int column)
        {
            string s = "";
            for (; column > 0; column = (column - 1) / 26) s = (char)('A' + (column - 1) % 26) + s;
            return s;
        }

        internal static Range Parse(Worksheet sheet, string address)
        {
            string a = address.Contains("!") ? address.Substring(address.IndexOf('!') + 1) : address;
            // Only A1-style cell references parse; a whole-column reference such as A:A, or a
            // name, gives no match and m[0] throws, unlike the spreadsheet program.
            MatchCollection m = Regex.Matches(a.Replace("$", ""), "([A-Za-z]+)([0-9]+)");
            Func<Match, Tuple<int, int>> cell = x => Tuple.Create(int.Parse(x.Groups[2].Value), x.Groups[1].Value.ToUpperInvariant().Aggregate(0, (n, ch) => n * 26 + ch - 'A' + 1));
            Tuple<int, int> first = cell(m[0]), last = m.Count > 1 ? cell(m[1]) : first;
            return new Range(sheet, first.Item1, first.Item2, last.Item1, last.Item2);
        }
    }

    public class ListObjects : IEnumerable
    {
        private readonly List<ListObject> _items = new List<ListObject>();
        internal ListObjects(Worksheet sheet) { }
        public int Count { get { return _items.Count; } }
        public ListObject this[object index] { get { return _items[Convert.ToInt32(index) - 1]; } }
        public IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
        public ListObject Add(object SourceType = null, object Source = null) { var l = new ListObject { Range = Source as Range }; _items.Add(l); return l; }
    }

    /// <summary>A table on a sheet: the block of cells it covers.</summary>
    public class ListObject
    {
        public Range Range { get; internal set; }
        public void Resize(Range Range) { this.Range = Range; }
    }
}

namespace Microsoft.Office.Interop.Graph
{
    public class Chart
    {
        public Application Application { get; } = new Application();
        /// <summary>
        /// A fresh collection on each read, and its Count is always 0; the chart program's
        /// collection counts the chart's series.
        /// </summary>
        public SeriesCollection SeriesCollection { get { return new SeriesCollection(); } }
    }

    public class SeriesCollection { public int Count { get { return 0; } } }

    public class Application
    {
        public DataSheet DataSheet { get; } = new DataSheet();
        public void Update() { }
        public void Quit() { }
    }

    /// <summary>The chart program's data sheet: a grid of values addressed from (1,1).</summary>
    public class DataSheet
    {
        internal readonly Dictionary<Tuple<int, int>, object> Values = new Dictionary<Tuple<int, int>, object>();
        public Range Cells { get { return new Range(this, 0, 0); } }
        public Range Rows { get { return new Range(this, 0, 0) { Kind = 1 }; } }
        public Range Columns { get { return new Range(this, 0, 0) { Kind = 2 }; } }
    }

    /// <summary>A cell (row and column set), a row or a column (Kind 1 / 2) or the whole sheet of a data sheet.</summary>
    public class Range
    {
        private readonly DataSheet _sheet;
        private readonly int _row, _column;
        internal int Kind;
        internal Range(DataSheet sheet, int row, int column) { _sheet = sheet; _row = row; _column = column; }

        public Range this[object Row, object Column = null]
        {
            get
            {
                int a = Convert.ToInt32(Row);
                if (Kind == 1) return new Range(_sheet, a, 0) { Kind = 1 };
                if (Kind == 2) return new Range(_sheet, 0, a) { Kind = 2 };
                return new Range(_sheet, a, Convert.ToInt32(Column));
            }
        }


        public object Value
        {
            get { object v; return _sheet.Values.TryGetValue(Tuple.Create(_row, _column), out v) ? v : ""; }
            set { _sheet.Values[Tuple.Create(_row, _column)] = value; }
        }

        /// <summary>Whether a row or column is taken into the chart.</summary>
        public bool Include { get; set; } = true;

        /// <summary>
        /// On a row or column (Kind 1 or 2) this removes only the one key at column or row 0, not
        /// that row's or column's cells, which the chart program clears.
        /// </summary>
        public void Clear() { if (_row == 0 && _column == 0) _sheet.Values.Clear(); else _sheet.Values.Remove(Tuple.Create(_row, _column)); }
    }
}
