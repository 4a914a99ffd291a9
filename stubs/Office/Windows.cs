// Stand-in for the presentation program's object model, part 3: document and slide show windows,
// the selection, and the file format that Save writes and Open reads (plain XML, with the cells of
// tables, charts and Graph charts).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Models the presentation program's windows in memory. A document window's View tracks a slide
    /// index and its Selection holds a list of shapes. SlideShowSettings.Run makes at most one
    /// SlideShowWindow per presentation, and its SlideShowView steps over the slides not marked
    /// hidden, raising the application's show events. PresentationFile saves and loads a
    /// presentation as plain XML rather than PowerPoint's own file format.
    /// </summary>
    public class DocumentWindows : IEnumerable
    {
        private readonly List<DocumentWindow> _items = new List<DocumentWindow>();
        public int Count { get { return _items.Count; } }
        public DocumentWindow this[int index] { get { return _items[index - 1]; } }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
        internal void Add(DocumentWindow w) { _items.Add(w); }
    }

    /// <summary>The editing window of a presentation: its current slide and selection.</summary>
    public class DocumentWindow
    {
        internal DocumentWindow(Presentation pres)
        {
            Presentation = pres;
            View = new View(this);
            Selection = new Selection(this);
        }

        public Presentation Presentation { get; }
        public View View { get; }
        public Selection Selection { get; }
        public PpWindowState WindowState { get; set; } = PpWindowState.ppWindowNormal;
        public string Caption { get { return Presentation.Name; } }
        public void Activate() { Presentation.Application.Activate(this); }

        /// <summary>What the host does when the user selects shapes on the current slide (raises WindowSelectionChange).</summary>
        public void SelectShapes(params Shape[] shapes)
        {
            Selection.Shapes = shapes.ToList();
            Presentation.Application.OnSelectionChange(Selection);
        }
    }

    public class View
    {
        private readonly DocumentWindow _window;
        private int _slideIndex = 1;
        internal View(DocumentWindow window) { _window = window; }

        public Slide Slide
        {
            get
            {
                Slides slides = _window.Presentation.Slides;
                if (slides.Count == 0) throw new COMException("No slide is shown.");
                return slides[Math.Min(_slideIndex, slides.Count)];
            }
        }

        public void GotoSlide(int Index)
        {
            _slideIndex = Index;
            _window.Selection.Shapes.Clear();
        }
    }

    public class Selection
    {
        private readonly DocumentWindow _window;
        internal List<Shape> Shapes = new List<Shape>();
        internal Selection(DocumentWindow window) { _window = window; }

        public DocumentWindow Parent { get { return _window; } }
        /// <summary>
        /// In this stub the type is only ever shapes or slides; PowerPoint can also report text or
        /// no selection.
        /// </summary>
        public PpSelectionType Type { get { return Shapes.Count > 0 ? PpSelectionType.ppSelectionShapes : PpSelectionType.ppSelectionSlides; } }

        public ShapeRange ShapeRange
        {
            get
            {
                if (Shapes.Count == 0) throw new COMException("Nothing appropriate is currently selected.");
                return new ShapeRange(Shapes.ToList());
            }
        }

        public SlideRange SlideRange { get { return new SlideRange(new List<Slide> { _window.View.Slide }); } }
        public void Unselect() { Shapes.Clear(); }
    }

    public class SlideShowSettings
    {
        private readonly Presentation _pres;
        internal SlideShowSettings(Presentation pres) { _pres = pres; }
        public MsoTriState LoopUntilStopped { get; set; } = MsoTriState.msoFalse;

        /// <summary>Starts the slide show (raises SlideShowBegin, then SlideShowNextSlide for the first slide).</summary>
        public SlideShowWindow Run()
        {
            if (_pres.SlideShowWindow != null) return _pres.SlideShowWindow;
            var w = new SlideShowWindow(_pres);
            _pres.SlideShowWindow = w;
            _pres.Application.SlideShowWindows.Add(w);
            _pres.Application.OnSlideShowBegin(w);
            w.View.First();
            return w;
        }
    }

    public class SlideShowWindows : IEnumerable
    {
        private readonly List<SlideShowWindow> _items = new List<SlideShowWindow>();
        public int Count { get { return _items.Count; } }
        public SlideShowWindow this[int index] { get { return _items[index - 1]; } }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
        internal void Add(SlideShowWindow w) { _items.Add(w); }
        internal void Remove(SlideShowWindow w) { _items.Remove(w); }
    }

    public class SlideShowWindow
    {
        internal SlideShowWindow(Presentation pres)
        {
            Presentation = pres;
            View = new SlideShowView(this);
        }

        public Presentation Presentation { get; }
        public SlideShowView View { get; }
        public float Left { get; set; }
        public float Top { get; set; }
        /// <summary>
        /// Setting Width or Height is ignored in this stub and both always read back the slide
        /// size; in PowerPoint these properties are read/write.
        /// </summary>
        public float Width { get { return Presentation.PageSetup.SlideWidth; } set { } }
        public float Height { get { return Presentation.PageSetup.SlideHeight; } set { } }
        /// <summary>
        /// The stub always gives 0 here, where PowerPoint gives the show window's real handle.
        /// </summary>
        public int HWND { get { return 0; } }
        /// <summary>
        /// Active is always msoTrue and Activate does nothing in this stub, whereas PowerPoint
        /// reports and changes whether the show window is the active one.
        /// </summary>
        public MsoTriState Active { get { return MsoTriState.msoTrue; } }
        public void Activate() { }
    }

    /// <summary>The running show: its position among the visible slides.</summary>
    public class SlideShowView
    {
        private readonly SlideShowWindow _window;
        private int _slideIndex;
        internal SlideShowView(SlideShowWindow window) { _window = window; }

        public PpSlideShowState State { get; private set; } = PpSlideShowState.ppSlideShowRunning;
        public MsoTriState AcceleratorsEnabled { get; set; } = MsoTriState.msoTrue;
        public float SlideElapsedTime { get; set; }

        public Slide Slide { get { return _slideIndex < 1 ? null : _window.Presentation.Slides[_slideIndex]; } }

        /// <summary>Position of the current slide in the show (hidden slides don't count).</summary>
        public int CurrentShowPosition
        {
            get { return Visible().IndexOf(_slideIndex) + 1; }
        }

        private List<int> Visible()
        {
            return _window.Presentation.Slides.Items
                .Where(s => s.SlideShowTransition.Hidden != MsoTriState.msoTrue)
                .Select(s => s.SlideIndex).ToList();
        }

        internal void First()
        {
            List<int> v = Visible();
            if (v.Count == 0) { Exit(); return; }
            Show(v[0]);
        }

        private void Show(int slideIndex)
        {
            _slideIndex = slideIndex;
            SlideElapsedTime = 0;
            _window.Presentation.Application.OnSlideShowNextSlide(_window);
        }

        /// <summary>Goes to the next visible slide; past the last one the show ends.</summary>
        public void Next()
        {
            if (State == PpSlideShowState.ppSlideShowDone) return;
            int next = Visible().FirstOrDefault(i => i > _slideIndex);
            if (next == 0)
            {
                if (_window.Presentation.SlideShowSettings.LoopUntilStopped == MsoTriState.msoTrue) First(); else Exit();
                return;
            }
            Show(next);
        }

        public void Previous()
        {
            int prev = Visible().LastOrDefault(i => i < _slideIndex);
            if (prev > 0) Show(prev);
        }

        /// <summary>
        /// ResetSlide is ignored in this stub, while PowerPoint uses it to decide whether a
        /// revisited slide's animations start over.
        /// </summary>
        public void GotoSlide(int Index, MsoTriState ResetSlide = MsoTriState.msoTrue)
        {
            if (Index < 1 || Index > _window.Presentation.Slides.Count) throw new COMException("Slide index out of range.");
            Show(Index);
        }

        /// <summary>Ends the show (raises SlideShowEnd).</summary>
        public void Exit()
        {
            if (State == PpSlideShowState.ppSlideShowDone) return;
            State = PpSlideShowState.ppSlideShowDone;
            Presentation pres = _window.Presentation;
            pres.SlideShowWindow = null;
            pres.Application.SlideShowWindows.Remove(_window);
            pres.Application.OnSlideShowEnd(pres);
        }
    }

    /// <summary>The stand-in's file format: the presentation's slides, shapes, text, tables, chart data and tags as XML.</summary>
    internal static class PresentationFile
    {
        private static string FormatNumber(float v) { return v.ToString(CultureInfo.InvariantCulture); }
        private static float ParseNumber(XElement e, string name) { return float.Parse((string)e.Attribute(name) ?? "0", CultureInfo.InvariantCulture); }

        private static XElement TagsOf(Tags tags)
        {
            return new XElement("Tags", tags.Items.Select(kv => new XElement("Tag", new XAttribute("Name", kv.Key), new XAttribute("Value", kv.Value))));
        }

        private static void ReadTags(XElement parent, Tags tags)
        {
            XElement t = parent.Element("Tags");
            if (t == null) return;
            foreach (XElement e in t.Elements("Tag")) tags.Items.Add(new KeyValuePair<string, string>((string)e.Attribute("Name"), (string)e.Attribute("Value")));
        }

        /// <summary>A sheet's cells, each with its row, column and value type.</summary>
        private static XElement CellsOf(string name, XAttribute attribute, Dictionary<Tuple<int, int>, object> values)
        {
            return new XElement(name, attribute, values.Select(kv => new XElement("Cell", new XAttribute("Row", kv.Key.Item1), new XAttribute("Column", kv.Key.Item2),
                new XAttribute("Type", Convert.GetTypeCode(kv.Value)), Convert.ToString(kv.Value, CultureInfo.InvariantCulture))));
        }

        private static void ReadCells(XElement e, Dictionary<Tuple<int, int>, object> values)
        {
            foreach (XElement c in e.Elements("Cell"))
                values[Tuple.Create((int)c.Attribute("Row"), (int)c.Attribute("Column"))] =
                    Convert.ChangeType((string)c, (TypeCode)Enum.Parse(typeof(TypeCode), (string)c.Attribute("Type")), CultureInfo.InvariantCulture);
        }

        private static XElement ShapeOf(Shape s)
        {
            var e = new XElement("Shape",
                new XAttribute("Name", s.Name), new XAttribute("Type", (int)s.Type),
                new XAttribute("Left", FormatNumber(s.Left)), new XAttribute("Top", FormatNumber(s.Top)),
                new XAttribute("Width", FormatNumber(s.Width)), new XAttribute("Height", FormatNumber(s.Height)),
                new XAttribute("Visible", (int)s.Visible), new XAttribute("Source", s.LinkFormat.SourceFullName),
                new XElement("Text", s.TextFrame.TextRange.Text), TagsOf(s.Tags));
            if (s.Table != null)
                e.Add(new XElement("Table", new XAttribute("Columns", s.Table.Columns.Count),
                    s.Table.Cells.Select(r => new XElement("Row", r.Select(c => new XElement("Cell", c.Shape.TextFrame.TextRange.Text))))));
            if (s.Chart != null)
                e.Add(CellsOf("Chart", new XAttribute("SourceData", s.Chart.SourceData), s.Chart.ChartData.Cells));
            if (s.OLEFormat.Object is Graph.Chart g)
                e.Add(CellsOf("Graph", new XAttribute("ProgID", s.OLEFormat.ProgID), g.Application.DataSheet.Values));
            return e;
        }

        private static void ReadShapes(XElement parent, Presentation pres, Shapes shapes)
        {
            foreach (XElement e in parent.Elements("Shape"))
            {
                Shape s = shapes.New((MsoShapeType)(int)e.Attribute("Type"), ParseNumber(e, "Left"), ParseNumber(e, "Top"), ParseNumber(e, "Width"), ParseNumber(e, "Height"));
                s.Name = (string)e.Attribute("Name");
                s.Visible = (MsoTriState)(int)e.Attribute("Visible");
                s.LinkFormat.SourceFullName = (string)e.Attribute("Source");
                s.TextFrame.TextRange.Text = (string)e.Element("Text");
                ReadTags(e, s.Tags);
                XElement t = e.Element("Table");
                if (t != null)
                {
                    List<XElement> rows = t.Elements("Row").ToList();
                    s.CreateTable(rows.Count, (int)t.Attribute("Columns"));
                    for (int r = 0; r < rows.Count; r++)
                    {
                        List<XElement> cells = rows[r].Elements("Cell").ToList();
                        for (int c = 0; c < cells.Count; c++) s.Table.Cells[r][c].Shape.TextFrame.TextRange.Text = (string)cells[c];
                    }
                }
                XElement chart = e.Element("Chart");
                if (chart != null)
                {
                    s.Chart = new Chart();
                    ReadCells(chart, s.Chart.ChartData.Cells);
                    s.Chart.SetSourceData((string)chart.Attribute("SourceData"));
                }
                XElement graph = e.Element("Graph");
                if (graph != null)
                {
                    s.OLEFormat.Embed((string)graph.Attribute("ProgID"));
                    ReadCells(graph, ((Graph.Chart)s.OLEFormat.Object).Application.DataSheet.Values);
                }
            }
        }

        internal static void Write(Presentation pres, string fileName)
        {
            var doc = new XDocument(new XElement("Presentation",
                new XAttribute("SlideWidth", FormatNumber(pres.PageSetup.SlideWidth)), new XAttribute("SlideHeight", FormatNumber(pres.PageSetup.SlideHeight)),
                TagsOf(pres.Tags),
                new XElement("Master", pres.SlideMaster.Shapes.Items.Select(ShapeOf)),
                pres.Slides.Items.Select(sl => new XElement("Slide",
                    new XAttribute("Name", sl.Name), new XAttribute("Hidden", (int)sl.SlideShowTransition.Hidden),
                    new XAttribute("AdvanceOnTime", (int)sl.SlideShowTransition.AdvanceOnTime),
                    new XAttribute("AdvanceTime", FormatNumber(sl.SlideShowTransition.AdvanceTime)),
                    TagsOf(sl.Tags), sl.Shapes.Items.Select(ShapeOf)))));
            doc.Save(fileName);
        }

        internal static void Read(Presentation pres, string fileName)
        {
            XElement root;
            try { root = XDocument.Load(fileName).Root; }
            catch (Exception ex) { throw new COMException("The file " + fileName + " is not a presentation this host can read: " + ex.Message); }
            pres.PageSetup.SlideWidth = ParseNumber(root, "SlideWidth");
            pres.PageSetup.SlideHeight = ParseNumber(root, "SlideHeight");
            ReadTags(root, pres.Tags);
            ReadShapes(root.Element("Master"), pres, pres.SlideMaster.Shapes);
            foreach (XElement e in root.Elements("Slide"))
            {
                var sl = new Slide(pres, pres.NextSlideId++) { Name = (string)e.Attribute("Name") };
                pres.Slides.Items.Add(sl);
                sl.SlideShowTransition.Hidden = (MsoTriState)(int)e.Attribute("Hidden");
                sl.SlideShowTransition.AdvanceOnTime = (MsoTriState)(int)e.Attribute("AdvanceOnTime");
                sl.SlideShowTransition.AdvanceTime = ParseNumber(e, "AdvanceTime");
                ReadTags(e, sl.Tags);
                ReadShapes(e, pres, sl.Shapes);
            }
        }
    }
}
