// Example host, its window: the add-in's ribbon tabs with their buttons on top, the host's own
// commands below them (presentation, slides and shapes, slide show), the open presentation's
// slides and shapes, and a log of the host's events as they are raised.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.Office.Tools.Ribbon;
using Microsoft.VisualStudio.Tools.Applications.Runtime;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace Host
{
    internal sealed class HostWindow : Form
    {
        private readonly PowerPoint.Application _app;
        private readonly TabControl _ribbon = new TabControl { Dock = DockStyle.Top, Height = 150 };
        private readonly ToolStrip _commands = new ToolStrip { Dock = DockStyle.Top };
        private readonly ListBox _slides = new ListBox { Dock = DockStyle.Left, Width = 180, IntegralHeight = false };
        private readonly ListBox _shapes = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
        private readonly ListBox _log = new ListBox { Dock = DockStyle.Bottom, Height = 160, IntegralHeight = false, HorizontalScrollbar = true };
        private readonly Dictionary<Control, RibbonControl> _controls = new Dictionary<Control, RibbonControl>();
        /// <summary>
        /// Office shows a change to a ribbon control's Enabled or Visible at once. Here it appears
        /// only on the next 300 ms tick of this timer, or when ShowRibbons runs.
        /// </summary>
        private readonly Timer _sync = new Timer { Interval = 300 };
        private bool _filling;

        public IEntryPoint AddIn { get; set; }

        public HostWindow(PowerPoint.Application app)
        {
            _app = app;
            Text = "Presentation host (stand-in)";
            Width = 1200;
            Height = 760;

            var middle = new Panel { Dock = DockStyle.Fill };
            middle.Controls.Add(_shapes);
            middle.Controls.Add(new Splitter { Dock = DockStyle.Left });
            middle.Controls.Add(_slides);
            Controls.Add(middle);
            Controls.Add(_log);
            Controls.Add(_commands);
            Controls.Add(_ribbon);

            AddCommand("New", () => _app.Presentations.Add());
            AddCommand("Open...", () => { using (var d = new OpenFileDialog()) if (d.ShowDialog(this) == DialogResult.OK) OpenPresentation(d.FileName); });
            AddCommand("Save", () => { if (Pres.Path == "") SaveAs(); else Pres.Save(); });
            AddCommand("Save As...", SaveAs);
            AddCommand("Close", () => Pres.Close());
            _commands.Items.Add(new ToolStripSeparator());
            AddCommand("Add slide", () => { PowerPoint.Slide s = Pres.Slides.Add(Pres.Slides.Count + 1); _app.ActiveWindow.View.GotoSlide(s.SlideIndex); });
            AddCommand("Add text box", () => AddShape(Slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 50, 50, 300, 50), "Text"));
            AddCommand("Add table", () => AddShape(Slide.Shapes.AddTable(3, 3, 50, 150, 400, 120), null));
            AddCommand("Add chart", () => AddShape(Slide.Shapes.AddChart2(-1, XlChartType.xlColumnClustered, 50, 150, 400, 250), null));
            AddCommand("Add graph", () => AddShape(Slide.Shapes.AddOLEObject(50, 150, 400, 250, "MSGraph.Chart.8"), null));
            AddCommand("Add rectangle", () => AddShape(Slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 100, 100, 100, 60), null));
            _commands.Items.Add(new ToolStripSeparator());
            AddCommand("Slide show", () => Pres.SlideShowSettings.Run());
            AddCommand("Next slide", () => Pres.SlideShowWindow?.View.Next());
            AddCommand("End show", () => Pres.SlideShowWindow?.View.Exit());

            _slides.SelectedIndexChanged += (s, e) =>
            {
                if (_filling || _slides.SelectedIndex < 0) return;
                _app.ActiveWindow.View.GotoSlide(_slides.SelectedIndex + 1);
                FillShapes();
            };
            _shapes.SelectedIndexChanged += (s, e) =>
            {
                if (_filling) return;
                PowerPoint.Shape shape = _shapes.SelectedItem is ShapeItem i ? i.Shape : null;
                Run("select shape", () => _app.ActiveWindow.SelectShapes(shape == null ? new PowerPoint.Shape[0] : new[] { shape }));
            };

            _app.NewPresentation += p => Log("event NewPresentation " + p.Name);
            _app.AfterNewPresentation += p => { Log("event AfterNewPresentation " + p.Name); Fill(); };
            _app.PresentationOpen += p => Log("event PresentationOpen " + p.FullName);
            _app.AfterPresentationOpen += p => { Log("event AfterPresentationOpen " + p.FullName); Fill(); };
            _app.PresentationBeforeSave += (PowerPoint.Presentation p, ref bool cancel) => Log("event PresentationBeforeSave " + p.FullName);
            _app.PresentationSave += p => Log("event PresentationSave " + p.FullName);
            _app.PresentationClose += p => Log("event PresentationClose " + p.FullName);
            _app.PresentationCloseFinal += p => { Log("event PresentationCloseFinal " + p.FullName); Fill(); };
            _app.PresentationNewSlide += s => { Log("event PresentationNewSlide " + s.SlideIndex); Fill(); };
            _app.WindowActivate += (p, w) => Log("event WindowActivate " + p.Name);
            _app.WindowDeactivate += (p, w) => Log("event WindowDeactivate " + p.Name);
            _app.WindowSelectionChange += sel => Log("event WindowSelectionChange");
            _app.SlideShowBegin += w => Log("event SlideShowBegin " + w.Presentation.Name);
            _app.SlideShowNextSlide += w => Log("event SlideShowNextSlide, show position " + w.View.CurrentShowPosition);
            _app.SlideShowEnd += p => { Log("event SlideShowEnd " + p.Name); Fill(); };

            _sync.Tick += (s, e) => SyncRibbon();
            _sync.Start();
        }

        private PowerPoint.Presentation Pres { get { return _app.ActivePresentation; } }
        private PowerPoint.Slide Slide { get { return _app.ActiveWindow.View.Slide; } }

        public void Log(string message)
        {
            // The host raises its events on its own thread, also when a worker of the add-in calls it.
            if (InvokeRequired) { Invoke(new Action<string>(Log), message); return; }
            _log.Items.Add(DateTime.Now.ToString("HH:mm:ss ") + message);
            _log.TopIndex = Math.Max(0, _log.Items.Count - 1);
            Console.WriteLine(message);
        }

        /// <summary>Runs a host command or an add-in handler; an error is logged and shown, as the host would.</summary>
        private void Run(string what, Action action)
        {
            try { action(); }
            catch (Exception ex)
            {
                Log(what + ": " + ex.GetType().Name + ": " + ex.Message);
                MessageBox.Show(this, ex.Message, what, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            Fill();
        }

        private void AddCommand(string text, Action action)
        {
            _commands.Items.Add(new ToolStripButton(text, null, (s, e) => Run(text, action)));
        }

        private void SaveAs()
        {
            using (var d = new SaveFileDialog { Filter = "Presentation (*.pptx)|*.pptx|All files|*.*" })
                if (d.ShowDialog(this) == DialogResult.OK) Pres.SaveAs(d.FileName);
        }

        public void OpenPresentation(string fileName)
        {
            Run("Open", () => _app.Presentations.Open(fileName));
        }

        private void AddShape(PowerPoint.Shape shape, string text)
        {
            if (text != null) shape.TextFrame.TextRange.Text = text;
            Fill();
        }

        /// <summary>Shows the add-in's ribbons: a page a tab, a box a group, a control an item.</summary>
        public void ShowRibbons(IEnumerable<IRibbonExtension> ribbons)
        {
            foreach (RibbonBase ribbon in ribbons.OfType<RibbonBase>())
                foreach (RibbonTab tab in ribbon.Tabs)
                {
                    // Office merges groups aimed at a built-in tab into that tab and shows its own
                    // label. Here every RibbonTab becomes a separate page, with the label taken
                    // from the id minus "Tab": two ribbons on TabHome give two pages named "Home".
                    string label = tab.ControlId.ControlIdType == RibbonControlIdType.Office ? tab.ControlId.OfficeId.Replace("Tab", "") : tab.Label;
                    var page = new TabPage(label);
                    var groups = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, AutoScroll = true };
                    foreach (RibbonGroup group in tab.Groups) groups.Controls.Add(GroupFor(group));
                    page.Controls.Add(groups);
                    _ribbon.TabPages.Add(page);
                }
            SyncRibbon();
        }

        /// <summary>A group's controls in columns of four, as the host lays out small buttons.</summary>
        private Control GroupFor(RibbonGroup group)
        {
            var box = new GroupBox { Text = group.Label };
            int x = 6, y = 18, columnWidth = 0, row = 0;
            foreach (RibbonControl item in group.Items)
            {
                Control c = ControlFor(item);
                if (row == 4) { x += columnWidth + 4; y = 18; columnWidth = 0; row = 0; }
                c.Location = new Point(x, y);
                box.Controls.Add(c);
                columnWidth = Math.Max(columnWidth, c.PreferredSize.Width);
                y += 26;
                row++;
            }
            box.Size = new Size(Math.Max(x + columnWidth + 8, TextRenderer.MeasureText(group.Label, box.Font).Width + 16), 18 + 4 * 26 + 4);
            return box;
        }

        private Control ControlFor(RibbonControl item)
        {
            Control c;
            if (item is RibbonButton button)
            {
                var b = new Button { Text = button.Label, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Height = 24 };
                b.Click += (s, e) => Run(button.Label, button.PerformClick);
                c = b;
            }
            else if (item is RibbonEditBox edit)
            {
                var t = new TextBox { Width = 50 };
                // Office raises an edit box's TextChanged only when the user commits the text,
                // with Enter or by leaving the box. Here every keystroke calls PerformTextChanged
                // with the text typed so far.
                t.TextChanged += (s, e) => Run(edit.Label, () => edit.PerformTextChanged(t.Text));
                c = t;
            }
            else
            {
                // Only buttons and edit boxes are built. Any other ribbon control appears as a
                // thin bar with no handler, while Office shows and runs it as its own kind.
                c = new Label { Width = 40, Height = 2, BorderStyle = BorderStyle.Fixed3D };
            }
            _controls[c] = item;
            return c;
        }

        /// <summary>Keeps the shown controls as enabled and visible as the add-in has set its ribbon.</summary>
        private void SyncRibbon()
        {
            foreach (KeyValuePair<Control, RibbonControl> kv in _controls)
            {
                kv.Key.Enabled = kv.Value.Enabled;
                kv.Key.Visible = kv.Value.Visible;
            }
        }

        private sealed class ShapeItem
        {
            public PowerPoint.Shape Shape;
            public override string ToString()
            {
                return Shape.Name + " (" + Shape.Type.ToString().Replace("mso", "") + ") " + Shape.TextFrame.TextRange.Text + (Shape.Tags.Count > 0 ? "  [" + Shape.Tags.Count + " tags]" : "")
                    + (Shape.Chart != null ? "  " + Rows(Shape.Chart.ChartData.Cells) : "")
                    + (Shape.OLEFormat.Object is Microsoft.Office.Interop.Graph.Chart g ? "  " + Rows(g.Application.DataSheet.Values) : "");
            }

            /// <summary>A chart's or Graph's data, from its first cell to the last one filled: "a, b / c, d".</summary>
            private static string Rows(Dictionary<Tuple<int, int>, object> cells)
            {
                var filled = cells.Where(kv => Convert.ToString(kv.Value) != "").Select(kv => kv.Key).ToList();
                if (filled.Count == 0) return "(no data)";
                int rows = filled.Max(k => k.Item1), columns = filled.Max(k => k.Item2);
                object v;
                return string.Join(" / ", Enumerable.Range(1, rows).Select(r => string.Join(", ", Enumerable.Range(1, columns).Select(c => cells.TryGetValue(Tuple.Create(r, c), out v) ? Convert.ToString(v) : ""))));
            }
        }

        /// <summary>Shows the active presentation's slides and the current slide's shapes.</summary>
        private void Fill()
        {
            if (InvokeRequired) { Invoke(new Action(Fill)); return; }
            _filling = true;
            try
            {
                _slides.Items.Clear();
                PowerPoint.DocumentWindow w = _app.ActiveWindow;
                Text = "Presentation host (stand-in)" + (w == null ? "" : " - " + w.Presentation.FullName);
                if (w == null) { _shapes.Items.Clear(); return; }
                foreach (PowerPoint.Slide s in w.Presentation.Slides)
                    _slides.Items.Add("Slide " + s.SlideIndex + (s.SlideShowTransition.Hidden == MsoTriState.msoTrue ? " (hidden)" : ""));
                if (w.Presentation.Slides.Count > 0) _slides.SelectedIndex = w.View.Slide.SlideIndex - 1;
            }
            finally { _filling = false; }
            FillShapes();
        }

        private void FillShapes()
        {
            _filling = true;
            try
            {
                _shapes.Items.Clear();
                PowerPoint.DocumentWindow w = _app.ActiveWindow;
                if (w == null || w.Presentation.Slides.Count == 0) return;
                foreach (PowerPoint.Shape s in w.View.Slide.Shapes) _shapes.Items.Add(new ShapeItem { Shape = s });
            }
            finally { _filling = false; }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            _app.Quit();
            try { AddIn?.OnShutdown(); }
            catch (Exception ex) { Console.WriteLine("Shutdown: " + ex.Message); }
            base.OnFormClosed(e);
        }
    }
}
