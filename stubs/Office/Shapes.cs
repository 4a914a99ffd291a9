// Stand-in for the presentation program's object model, part 2: shapes, text, tables, tags, chart
// shapes and embedded Graph charts (their data in Charts.cs).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>Name/value pairs kept with a presentation, slide or shape. Names are kept upper case, as the host does.</summary>
    public class Tags
    {
        private readonly Presentation _pres;
        internal readonly List<KeyValuePair<string, string>> Items = new List<KeyValuePair<string, string>>();

        internal Tags(Presentation pres) { _pres = pres; }

        public int Count { get { return Items.Count; } }

        public string this[string Name]
        {
            get
            {
                int i = IndexOf(Name);
                return i < 0 ? "" : Items[i].Value;
            }
        }

        public string Name(int Index) { return Items[Index - 1].Key; }
        public string Value(int Index) { return Items[Index - 1].Value; }

        public void Add(string Name, string Value)
        {
            var kv = new KeyValuePair<string, string>(Name.ToUpperInvariant(), Value ?? "");
            int i = IndexOf(Name);
            if (i < 0) Items.Add(kv); else Items[i] = kv;
            _pres?.Changed();
        }

        public void Delete(string Name)
        {
            int i = IndexOf(Name);
            if (i >= 0) Items.RemoveAt(i);
            _pres?.Changed();
        }

        private int IndexOf(string name)
        {
            return Items.FindIndex(kv => string.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase));
        }

        internal void CopyTo(Tags other)
        {
            foreach (var kv in Items) other.Items.Add(kv);
        }
    }

    public class Shapes : IEnumerable
    {
        private readonly Presentation _pres;
        internal readonly List<Shape> Items = new List<Shape>();

        internal Shapes(Presentation pres, object parent) { _pres = pres; Parent = parent; }

        public object Parent { get; }
        public int Count { get { return Items.Count; } }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }

        public Shape this[object index]
        {
            get
            {
                if (index is string s)
                {
                    Shape found = Items.FirstOrDefault(x => string.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase));
                    if (found == null) throw new COMException("The item with the specified name wasn't found.");
                    return found;
                }
                return Items[Convert.ToInt32(index) - 1];
            }
        }


        internal Shape New(MsoShapeType type, float left, float top, float width, float height)
        {
            var s = new Shape(_pres, this, _pres.NextShapeId++, type) { Left = left, Top = top, Width = width, Height = height };
            Items.Add(s);
            _pres.Changed();
            return s;
        }

        /// <summary>
        /// Orientation is ignored in this stub; in PowerPoint it sets the text direction of the new
        /// box.
        /// </summary>
        public Shape AddTextbox(MsoTextOrientation Orientation, float Left, float Top, float Width, float Height)
        {
            return New(MsoShapeType.msoTextBox, Left, Top, Width, Height);
        }

        /// <summary>
        /// Type is ignored, so no auto shape kind is kept; PowerPoint draws and records the
        /// requested shape, such as a rectangle or an oval.
        /// </summary>
        public Shape AddShape(MsoAutoShapeType Type, float Left, float Top, float Width, float Height)
        {
            return New(MsoShapeType.msoAutoShape, Left, Top, Width, Height);
        }

        public Shape AddPicture(string FileName, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width = -1, float Height = -1)
        {
            // The file is neither read nor checked, and a missing size becomes 100 points;
            // PowerPoint loads the picture and uses its own size.
            Shape s = New(LinkToFile == MsoTriState.msoFalse ? MsoShapeType.msoPicture : MsoShapeType.msoLinkedPicture, Left, Top, Width < 0 ? 100 : Width, Height < 0 ? 100 : Height);
            s.LinkFormat.SourceFullName = FileName;
            return s;
        }

        public Shape AddMediaObject(string FileName, float Left = 0, float Top = 0, float Width = -1, float Height = -1)
        {
            // As with pictures, the media file is not opened, and a missing size becomes 100
            // points rather than the size of the media.
            Shape s = New(MsoShapeType.msoMedia, Left, Top, Width < 0 ? 100 : Width, Height < 0 ? 100 : Height);
            s.LinkFormat.SourceFullName = FileName;
            return s;
        }

        public Shape AddMediaObject2(string FileName, MsoTriState LinkToFile = MsoTriState.msoFalse, MsoTriState SaveWithDocument = MsoTriState.msoTrue, float Left = 0, float Top = 0, float Width = -1, float Height = -1)
        {
            return AddMediaObject(FileName, Left, Top, Width, Height);
        }

        public Shape AddTable(int NumRows, int NumColumns, float Left = 0, float Top = 0, float Width = 400, float Height = 100)
        {
            Shape s = New(MsoShapeType.msoTable, Left, Top, Width, Height);
            s.CreateTable(NumRows, NumColumns);
            return s;
        }

        /// <summary>A chart whose chart data workbook starts empty.</summary>
        public Shape AddChart2(int Style = -1, XlChartType Type = XlChartType.xlColumnClustered, float Left = 0, float Top = 0, float Width = 400, float Height = 250, bool NewLayout = true)
        {
            // Style and Type are ignored here; PowerPoint builds the chart in the requested type
            // and style.
            Shape s = New(MsoShapeType.msoChart, Left, Top, Width, Height);
            s.Chart = new Chart();
            return s;
        }

        /// <summary>An embedded object: the chart program's chart (MSGraph.Chart), whose data sheet starts empty.</summary>
        public Shape AddOLEObject(float Left = 0, float Top = 0, float Width = 400, float Height = 250, string ClassName = "")
        {
            // Only MSGraph.Chart class names are embedded here, and any other name throws;
            // PowerPoint embeds any installed OLE server.
            if (!ClassName.StartsWith("MSGraph.Chart", StringComparison.OrdinalIgnoreCase)) throw new COMException("The server application for " + ClassName + " is not here.");
            Shape s = New(MsoShapeType.msoEmbeddedOLEObject, Left, Top, Width, Height);
            s.OLEFormat.Embed(ClassName);
            return s;
        }

        /// <summary>Pastes the shapes last copied with Shape.Copy.</summary>
        public ShapeRange Paste()
        {
            var copies = Clipboard.Shapes.Select(x => x.CloneInto(_pres, this)).ToList();
            Items.AddRange(copies);
            _pres.Changed();
            return new ShapeRange(copies);
        }

        public ShapeRange Range(object Index = null)
        {
            if (Index == null) return new ShapeRange(Items.ToList());
            if (Index is Array a) return new ShapeRange(a.Cast<object>().Select(i => this[i]).ToList());
            return new ShapeRange(new List<Shape> { this[Index] });
        }

        internal void Remove(Shape s) { Items.Remove(s); _pres.Changed(); }
    }

    public class ShapeRange : IEnumerable
    {
        private readonly List<Shape> _items;
        internal ShapeRange(List<Shape> items) { _items = items; }
        public int Count { get { return _items.Count; } }
        public Shape this[object index] { get { return _items[Convert.ToInt32(index) - 1]; } }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
        public string Name { get { return _items[0].Name; } }
        public int Id { get { return _items[0].Id; } }
        public Tags Tags { get { return _items[0].Tags; } }
        public MsoShapeType Type { get { return _items[0].Type; } }
        public void Delete() { foreach (Shape s in _items) s.Delete(); }
    }

    public class Shape
    {
        private readonly Presentation _pres;
        private float _left, _top, _width, _height;

        internal Shape(Presentation pres, Shapes parent, int id, MsoShapeType type)
        {
            _pres = pres;
            ParentShapes = parent;
            Id = id;
            Type = type;
            Name = type.ToString().Replace("mso", "") + " " + id;
            Tags = new Tags(pres);
            TextFrame = new TextFrame(this);
            Fill = new FillFormat();
            Line = new LineFormat();
            LinkFormat = new LinkFormat();
            AnimationSettings = new AnimationSettings();
        }

        internal Shapes ParentShapes { get; }
        public object Parent { get { return ParentShapes.Parent; } }
        public Application Application { get { return _pres.Application; } }
        public int Id { get; }
        public string Name { get; set; }
        public MsoShapeType Type { get; internal set; }
        public Tags Tags { get; }
        public TextFrame TextFrame { get; }
        /// <summary>
        /// TextFrame2 here gives the same TextFrame object, while in PowerPoint it gives a separate
        /// Office TextFrame2 object with its own members.
        /// </summary>
        public TextFrame TextFrame2 { get { return TextFrame; } }
        public FillFormat Fill { get; }
        public LineFormat Line { get; }
        public LinkFormat LinkFormat { get; }
        public AnimationSettings AnimationSettings { get; }
        public string AlternativeText { get; set; } = "";
        public string Title { get; set; } = "";
        public float Rotation { get; set; }
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public int ZOrderPosition { get { return ParentShapes.Items.IndexOf(this) + 1; } }

        public float Left { get { return _left; } set { _left = value; _pres.Changed(); } }
        public float Top { get { return _top; } set { _top = value; _pres.Changed(); } }
        public float Width { get { return _width; } set { _width = value; _pres.Changed(); } }
        public float Height { get { return _height; } set { _height = value; _pres.Changed(); } }

        public MsoTriState HasTextFrame { get { return Type == MsoShapeType.msoTable || Type == MsoShapeType.msoPicture ? MsoTriState.msoFalse : MsoTriState.msoTrue; } }
        public MsoTriState HasTable { get { return Table != null ? MsoTriState.msoTrue : MsoTriState.msoFalse; } }
        public MsoTriState HasChart { get { return Chart != null ? MsoTriState.msoTrue : MsoTriState.msoFalse; } }
        public Chart Chart { get; internal set; }
        public OLEFormat OLEFormat { get; } = new OLEFormat();

        private readonly Dictionary<PpMouseActivation, ActionSetting> _actions = new Dictionary<PpMouseActivation, ActionSetting>();
        public ActionSetting ActionSettings(PpMouseActivation Index)
        {
            ActionSetting a;
            if (!_actions.TryGetValue(Index, out a)) _actions[Index] = a = new ActionSetting();
            return a;
        }

        /// <summary>PickUp / Apply copy the look of one shape to another (fill and line here).</summary>
        public void PickUp() { Clipboard.Format = this; }
        public void Apply()
        {
            Shape f = Clipboard.Format;
            if (f == null) return;
            Fill.Visible = f.Fill.Visible; Fill.ForeColor.RGB = f.Fill.ForeColor.RGB;
            Line.Visible = f.Line.Visible; Line.ForeColor.RGB = f.Line.ForeColor.RGB;
        }
        public void PickupAnimation() { Clipboard.Animation = this; }
        /// <summary>
        /// The body is empty, so nothing is copied; PowerPoint applies the animation picked up with
        /// PickupAnimation.
        /// </summary>
        public void ApplyAnimation() { }
        public Table Table { get; private set; }

        public PlaceholderFormat PlaceholderFormat
        {
            get
            {
                if (Type != MsoShapeType.msoPlaceholder) throw new COMException("This shape is not a placeholder.");
                // Each read gives a new object with fixed defaults, so values set on it are lost;
                // PowerPoint reports the placeholder's real type.
                return new PlaceholderFormat();
            }
        }

        public GroupShapes GroupItems
        {
            get
            {
                if (Type != MsoShapeType.msoGroup) throw new COMException("This member can only be accessed for a group.");
                // The group is always reported empty here; PowerPoint returns the shapes inside
                // the group.
                return new GroupShapes(new List<Shape>());
            }
        }

        internal void CreateTable(int rows, int cols) { Table = new Table(_pres, this, rows, cols); }

        public void Delete() { ParentShapes.Remove(this); }
        public void Copy() { Clipboard.Shapes = new List<Shape> { this }; }
        /// <summary>
        /// Does nothing in this stub; PowerPoint selects the shape in the active window.
        /// </summary>
        public void Select(MsoTriState Replace = MsoTriState.msoTrue) { }

        public ShapeRange Duplicate()
        {
            Shape c = CloneInto(_pres, ParentShapes);
            c.Left += 10; c.Top += 10;
            ParentShapes.Items.Add(c);
            return new ShapeRange(new List<Shape> { c });
        }

        public void ZOrder(MsoZOrderCmd ZOrderCmd)
        {
            List<Shape> list = ParentShapes.Items;
            int i = list.IndexOf(this);
            list.RemoveAt(i);
            switch (ZOrderCmd)
            {
                case MsoZOrderCmd.msoBringToFront: list.Add(this); break;
                case MsoZOrderCmd.msoSendToBack: list.Insert(0, this); break;
                case MsoZOrderCmd.msoBringForward: list.Insert(Math.Min(i + 1, list.Count), this); break;
                default: list.Insert(Math.Max(i - 1, 0), this); break;
            }
        }

        /// <summary>
        /// RelativeToOriginalSize is ignored here, and the current height is always scaled; in
        /// PowerPoint, msoTrue scales from a picture's original size. ScaleWidth does the same with
        /// the width.
        /// </summary>
        public void ScaleHeight(float Factor, MsoTriState RelativeToOriginalSize, MsoScaleFrom fScale = MsoScaleFrom.msoScaleFromTopLeft)
        {
            float h = Height * Factor;
            if (fScale == MsoScaleFrom.msoScaleFromMiddle) Top -= (h - Height) / 2;
            else if (fScale == MsoScaleFrom.msoScaleFromBottomRight) Top -= h - Height;
            Height = h;
        }

        public void ScaleWidth(float Factor, MsoTriState RelativeToOriginalSize, MsoScaleFrom fScale = MsoScaleFrom.msoScaleFromTopLeft)
        {
            float w = Width * Factor;
            if (fScale == MsoScaleFrom.msoScaleFromMiddle) Left -= (w - Width) / 2;
            else if (fScale == MsoScaleFrom.msoScaleFromBottomRight) Left -= w - Width;
            Width = w;
        }

        internal Shape CloneInto(Presentation pres, Shapes parent)
        {
            var c = new Shape(pres, parent, pres.NextShapeId++, Type)
            {
                Name = Name, _left = _left, _top = _top, _width = _width, _height = _height,
                AlternativeText = AlternativeText, Title = Title, Rotation = Rotation, Visible = Visible
            };
            Tags.CopyTo(c.Tags);
            c.TextFrame.TextRange.Text = TextFrame.TextRange.Text;
            c.LinkFormat.SourceFullName = LinkFormat.SourceFullName;
            if (Table != null)
            {
                c.CreateTable(Table.Rows.Count, Table.Columns.Count);
                for (int r = 1; r <= Table.Rows.Count; r++)
                    for (int col = 1; col <= Table.Columns.Count; col++)
                        c.Table.Cell(r, col).Shape.TextFrame.TextRange.Text = Table.Cell(r, col).Shape.TextFrame.TextRange.Text;
            }
            return c;
        }
    }

    public class ActionSetting
    {
        public Hyperlink Hyperlink { get; } = new Hyperlink();
    }

    public class Hyperlink
    {
        public string Address { get; set; } = "";
        public string SubAddress { get; set; } = "";
        public string ScreenTip { get; set; } = "";
        public void Delete() { Address = ""; SubAddress = ""; ScreenTip = ""; }
    }

    public class OLEFormat
    {
        public object Object { get; internal set; }
        public string ProgID { get; internal set; } = "";
        internal void Embed(string progId) { ProgID = progId; Object = new Graph.Chart(); }
        /// <summary>
        /// Activate and DoVerb do nothing here; PowerPoint opens the embedded object in its server.
        /// </summary>
        public void Activate() { }
        public void DoVerb(int Index = 0) { }
    }

    public class GroupShapes : IEnumerable
    {
        private readonly List<Shape> _items;
        internal GroupShapes(List<Shape> items) { _items = items; }
        public int Count { get { return _items.Count; } }
        public Shape this[object index] { get { return _items[Convert.ToInt32(index) - 1]; } }
        public IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
    }

    public class PlaceholderFormat
    {
        public PpPlaceholderType Type { get; set; } = PpPlaceholderType.ppPlaceholderObject;
        public MsoShapeType ContainedType { get; set; } = MsoShapeType.msoAutoShape;
    }

    public class TextFrame
    {
        internal TextFrame(Shape shape) { Parent = shape; TextRange = new TextRange(); }
        public Shape Parent { get; }
        public TextRange TextRange { get; }
        public MsoTriState HasText { get { return string.IsNullOrEmpty(TextRange.Text) ? MsoTriState.msoFalse : MsoTriState.msoTrue; } }
        public MsoTriState WordWrap { get; set; } = MsoTriState.msoTrue;
        public int AutoSize { get; set; }
    }

    public class TextRange
    {
        public string Text { get; set; } = "";
        public Font Font { get; } = new Font();
        public int Length { get { return Text.Length; } }
        public ParagraphFormat ParagraphFormat { get; } = new ParagraphFormat();
        public TextRange InsertAfter(string NewText = "") { Text += NewText; return this; }
    }

    public class ParagraphFormat
    {
        public int Alignment { get; set; } = 1;
    }

    public class Font
    {
        public string Name { get; set; } = "Calibri";
        public float Size { get; set; } = 18f;
        public MsoTriState Bold { get; set; } = MsoTriState.msoFalse;
        public MsoTriState Italic { get; set; } = MsoTriState.msoFalse;
        public MsoTriState Underline { get; set; } = MsoTriState.msoFalse;
        public ColorFormat Color { get; } = new ColorFormat();
    }

    public class ColorFormat
    {
        public int RGB { get; set; }
    }

    public class FillFormat
    {
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public ColorFormat ForeColor { get; } = new ColorFormat();
        public ColorFormat BackColor { get; } = new ColorFormat();
        public float Transparency { get; set; }
        public string PictureFile { get; private set; }
        public void Solid() { PictureFile = null; }
        public void UserPicture(string PictureFile) { this.PictureFile = PictureFile; }
    }

    public class LineFormat
    {
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public ColorFormat ForeColor { get; } = new ColorFormat();
        public float Weight { get; set; } = 0.75f;
    }

    public class LinkFormat
    {
        public string SourceFullName { get; set; } = "";
        public int Updates { get; private set; }
        public void Update() { Updates++; }
        public void BreakLink() { SourceFullName = ""; }
    }

    public class AnimationSettings
    {
        public PlaySettings PlaySettings { get; } = new PlaySettings();
    }

    public class PlaySettings
    {
        public MsoTriState PlayOnEntry { get; set; } = MsoTriState.msoFalse;
        public MsoTriState HideWhileNotPlaying { get; set; } = MsoTriState.msoFalse;
        public MsoTriState LoopUntilStopped { get; set; } = MsoTriState.msoFalse;
        public MsoTriState RewindMovie { get; set; } = MsoTriState.msoFalse;
        public MsoTriState PauseAnimation { get; set; } = MsoTriState.msoFalse;
        public int StopAfterSlides { get; set; }
    }

    public class Table
    {
        private readonly Presentation _pres;
        internal readonly List<List<Cell>> Cells = new List<List<Cell>>();

        internal Table(Presentation pres, Shape parent, int rows, int cols)
        {
            _pres = pres;
            Parent = parent;
            Rows = new Rows(this);
            Columns = new Columns(this);
            for (int r = 0; r < rows; r++) Cells.Add(Enumerable.Range(0, cols).Select(c => NewCell()).ToList());
            for (int c = 0; c < cols; c++) Columns.Widths.Add(parent.Width / Math.Max(cols, 1));
        }

        public Shape Parent { get; }
        public Rows Rows { get; }
        public Columns Columns { get; }
        internal int ColumnCount { get { return Columns.Widths.Count; } }
        internal Cell NewCell() { return new Cell(this, new Shape(_pres, Parent.ParentShapes, 0, MsoShapeType.msoTextBox)); }
        internal void Changed() { _pres.Changed(); }

        public Cell Cell(int Row, int Column)
        {
            if (Row < 1 || Row > Cells.Count || Column < 1 || Column > ColumnCount) throw new COMException("The specified cell is out of range.");
            return Cells[Row - 1][Column - 1];
        }
    }

    public class Cell
    {
        internal Cell(Table table, Shape shape) { Parent = table; Shape = shape; }
        public object Parent { get; }
        public Shape Shape { get; }
        /// <summary>
        /// Selected is always false and Select does nothing, unlike PowerPoint, which tracks cell
        /// selection in the window.
        /// </summary>
        public bool Selected { get { return false; } }
        public void Select() { }
    }

    public class Rows : IEnumerable
    {
        private readonly Table _table;
        internal Rows(Table table) { _table = table; }
        public int Count { get { return _table.Cells.Count; } }
        public Row this[int index] { get { return new Row(_table, index); } }
        public IEnumerator GetEnumerator() { return Enumerable.Range(1, Count).Select(i => new Row(_table, i)).ToList().GetEnumerator(); }

        public Row Add(int BeforeRow = -1)
        {
            var row = Enumerable.Range(0, _table.ColumnCount).Select(c => _table.NewCell()).ToList();
            if (BeforeRow < 1 || BeforeRow > Count) _table.Cells.Add(row); else _table.Cells.Insert(BeforeRow - 1, row);
            _table.Changed();
            return new Row(_table, BeforeRow < 1 || BeforeRow > Count ? Count : BeforeRow);
        }
    }

    public class Row
    {
        private readonly Table _table;
        private readonly int _index;
        internal Row(Table table, int index) { _table = table; _index = index; }
        /// <summary>
        /// Each Rows indexer read makes a new Row, so a height set here is lost; PowerPoint resizes
        /// the row.
        /// </summary>
        public float Height { get; set; } = 20f;
        public CellRange Cells { get { return new CellRange(_table.Cells[_index - 1]); } }
        public void Delete() { _table.Cells.RemoveAt(_index - 1); _table.Changed(); }
    }

    public class Columns : IEnumerable
    {
        private readonly Table _table;
        internal readonly List<float> Widths = new List<float>();
        internal Columns(Table table) { _table = table; }
        public int Count { get { return Widths.Count; } }
        public Column this[int index] { get { return new Column(_table, index); } }
        public IEnumerator GetEnumerator() { return Enumerable.Range(1, Count).Select(i => new Column(_table, i)).ToList().GetEnumerator(); }

        public Column Add(int BeforeColumn = -1)
        {
            int at = BeforeColumn < 1 || BeforeColumn > Count ? Count : BeforeColumn - 1;
            Widths.Insert(at, Widths.Count > 0 ? Widths[Math.Max(at - 1, 0)] : 100f);
            foreach (List<Cell> row in _table.Cells) row.Insert(at, _table.NewCell());
            _table.Changed();
            return new Column(_table, at + 1);
        }
    }

    public class Column
    {
        private readonly Table _table;
        private readonly int _index;
        internal Column(Table table, int index) { _table = table; _index = index; }
        public float Width { get { return _table.Columns.Widths[_index - 1]; } set { _table.Columns.Widths[_index - 1] = value; } }
        public CellRange Cells { get { return new CellRange(_table.Cells.Select(r => r[_index - 1]).ToList()); } }
        public void Delete()
        {
            _table.Columns.Widths.RemoveAt(_index - 1);
            foreach (List<Cell> row in _table.Cells) row.RemoveAt(_index - 1);
            _table.Changed();
        }
    }

    public class CellRange : IEnumerable
    {
        private readonly List<Cell> _cells;
        internal CellRange(List<Cell> cells) { _cells = cells; }
        public int Count { get { return _cells.Count; } }
        public Cell this[int index] { get { return _cells[index - 1]; } }
        public IEnumerator GetEnumerator() { return _cells.GetEnumerator(); }
    }
}
