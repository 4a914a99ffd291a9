// Stand-in for the presentation program's object model (Microsoft.Office.Interop.PowerPoint),
// as far as the add-in calls it. A presentation keeps its slides, shapes, text, tables and tags
// in memory; Save and SaveAs write it to an XML file that Presentations.Open reads back. The
// Application raises its events when the host's operations run (open, new, save, close, slide
// show begin / next / end, window activation), as the real host does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public enum PpSaveAsFileType
    {
        ppSaveAsPresentation = 1, ppSaveAsShow = 7, ppSaveAsDefault = 11, ppSaveAsGIF = 16, ppSaveAsJPG = 17,
        ppSaveAsPNG = 18, ppSaveAsBMP = 19, ppSaveAsOpenXMLPresentation = 24, ppSaveAsPDF = 32, ppSaveAsWMV = 37,
        ppSaveAsMP4 = 39
    }

    public enum PpMouseActivation { ppMouseClick = 1, ppMouseOver = 2 }
    public enum PpWindowState { ppWindowNormal = 1, ppWindowMinimized = 2, ppWindowMaximized = 3 }
    public enum PpPlaceholderType { ppPlaceholderMixed = -2, ppPlaceholderTitle = 1, ppPlaceholderBody = 2, ppPlaceholderObject = 7, ppPlaceholderPicture = 18 }
    public enum PpSelectionType { ppSelectionNone = 0, ppSelectionSlides = 1, ppSelectionShapes = 2, ppSelectionText = 3 }
    public enum PpSlideLayout { ppLayoutTitle = 1, ppLayoutText = 2, ppLayoutBlank = 12, ppLayoutCustom = 32 }
    public enum PpSlideShowState { ppSlideShowRunning = 1, ppSlideShowPaused = 2, ppSlideShowDone = 5 }
    public enum MsoAnimateByLevel { msoAnimateLevelMixed = -1, msoAnimateLevelNone = 0 }
    public enum MsoAnimTriggerType { msoAnimTriggerOnPageClick = 1, msoAnimTriggerWithPrevious = 2, msoAnimTriggerAfterPrevious = 3 }
    public enum MsoAnimEffect { msoAnimEffectAppear = 1, msoAnimEffectFly = 2, msoAnimEffectMediaPlay = 83 }
    public enum MsoAnimDirection { msoAnimDirectionNone = 0, msoAnimDirectionUp = 1, msoAnimDirectionRight = 2, msoAnimDirectionDown = 3, msoAnimDirectionLeft = 4 }

    public delegate void EApplication_PresentationEventHandler(Presentation Pres);
    public delegate void EApplication_PresentationBeforeSaveEventHandler(Presentation Pres, ref bool Cancel);
    public delegate void EApplication_PresentationNewSlideEventHandler(Slide Sld);
    public delegate void EApplication_WindowEventHandler(Presentation Pres, DocumentWindow Wn);
    public delegate void EApplication_WindowSelectionChangeEventHandler(Selection Sel);
    public delegate void EApplication_SlideShowWindowEventHandler(SlideShowWindow Wn);

    /// <summary>The host program: its presentations, windows and events.</summary>
    public class Application
    {
        public Application()
        {
            Presentations = new Presentations(this);
            SlideShowWindows = new SlideShowWindows();
        }

        public Presentations Presentations { get; }
        public SlideShowWindows SlideShowWindows { get; }
        public string Version { get; set; } = "15.0";
        public string Name { get { return "Presentation host stand-in"; } }
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public DocumentWindow ActiveWindow { get; internal set; }

        public Presentation ActivePresentation
        {
            get
            {
                if (ActiveWindow == null) throw new COMException("No presentation is open.");
                return ActiveWindow.Presentation;
            }
        }

        public event EApplication_PresentationEventHandler NewPresentation;
        public event EApplication_PresentationEventHandler AfterNewPresentation;
        public event EApplication_PresentationEventHandler PresentationOpen;
        public event EApplication_PresentationEventHandler AfterPresentationOpen;
        public event EApplication_PresentationEventHandler PresentationClose;
        public event EApplication_PresentationEventHandler PresentationCloseFinal;
        public event EApplication_PresentationEventHandler PresentationSave;
        public event EApplication_PresentationBeforeSaveEventHandler PresentationBeforeSave;
        public event EApplication_PresentationNewSlideEventHandler PresentationNewSlide;
        public event EApplication_WindowEventHandler WindowActivate;
        public event EApplication_WindowEventHandler WindowDeactivate;
        public event EApplication_WindowSelectionChangeEventHandler WindowSelectionChange;
        public event EApplication_SlideShowWindowEventHandler SlideShowBegin;
        public event EApplication_SlideShowWindowEventHandler SlideShowNextSlide;
        public event EApplication_PresentationEventHandler SlideShowEnd;

        public event EventHandler Quitting;

        public void Quit()
        {
            foreach (Presentation p in Presentations.ToList()) p.Close();
            Quitting?.Invoke(this, EventArgs.Empty);
        }

        internal void OnNew(Presentation p, bool withWindow) { NewPresentation?.Invoke(p); if (withWindow) Activate(p.Windows[1]); AfterNewPresentation?.Invoke(p); }
        internal void OnOpen(Presentation p, bool withWindow) { PresentationOpen?.Invoke(p); if (withWindow) Activate(p.Windows[1]); AfterPresentationOpen?.Invoke(p); }
        internal bool OnBeforeSave(Presentation p) { bool cancel = false; PresentationBeforeSave?.Invoke(p, ref cancel); return cancel; }
        internal void OnSave(Presentation p) { PresentationSave?.Invoke(p); }
        internal void OnNewSlide(Slide s) { PresentationNewSlide?.Invoke(s); }
        internal void OnSelectionChange(Selection s) { WindowSelectionChange?.Invoke(s); }
        internal void OnSlideShowBegin(SlideShowWindow w) { SlideShowBegin?.Invoke(w); }
        internal void OnSlideShowNextSlide(SlideShowWindow w) { SlideShowNextSlide?.Invoke(w); }
        internal void OnSlideShowEnd(Presentation p) { SlideShowEnd?.Invoke(p); }

        internal void OnClose(Presentation p)
        {
            PresentationClose?.Invoke(p);
            if (ActiveWindow != null && ActiveWindow.Presentation == p)
            {
                WindowDeactivate?.Invoke(p, ActiveWindow);
                ActiveWindow = null;
            }
            Presentations.Remove(p);
            PresentationCloseFinal?.Invoke(p);
            Presentation next = Presentations.LastOrDefault();
            if (next != null && ActiveWindow == null) Activate(next.Windows[1]);
        }

        internal void Activate(DocumentWindow w)
        {
            if (ActiveWindow == w) return;
            if (ActiveWindow != null) WindowDeactivate?.Invoke(ActiveWindow.Presentation, ActiveWindow);
            ActiveWindow = w;
            WindowActivate?.Invoke(w.Presentation, w);
        }
    }

    public class Presentations : IEnumerable
    {
        private readonly Application _app;
        private readonly List<Presentation> _items = new List<Presentation>();
        private int _untitled;

        internal Presentations(Application app) { _app = app; }

        public int Count { get { return _items.Count; } }
        public Presentation this[object index] { get { return index is string s ? _items.First(p => string.Equals(p.Name, s, StringComparison.OrdinalIgnoreCase)) : _items[Convert.ToInt32(index) - 1]; } }
        public Application Application { get { return _app; } }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
        internal List<Presentation> ToList() { return _items.ToList(); }
        internal Presentation LastOrDefault() { return _items.LastOrDefault(); }
        internal void Remove(Presentation p) { _items.Remove(p); }

        /// <summary>A new, empty presentation (raises NewPresentation and AfterNewPresentation).</summary>
        public Presentation Add(MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            _untitled++;
            var p = new Presentation(_app, "Presentation" + _untitled, "");
            _items.Add(p);
            _app.OnNew(p, WithWindow != MsoTriState.msoFalse);
            return p;
        }

        /// <summary>Reads a presentation that Save wrote (raises PresentationOpen and AfterPresentationOpen).</summary>
        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            string full = System.IO.Path.GetFullPath(FileName);
            if (!File.Exists(full)) throw new COMException("File not found: " + FileName);
            var p = new Presentation(_app, System.IO.Path.GetFileName(full), System.IO.Path.GetDirectoryName(full));
            PresentationFile.Read(p, full);
            p.ReadOnly = ReadOnly;
            p.Saved = MsoTriState.msoTrue;
            _items.Add(p);
            _app.OnOpen(p, WithWindow != MsoTriState.msoFalse);
            return p;
        }
    }

    public class Presentation
    {
        internal Presentation(Application app, string name, string path)
        {
            Application = app;
            Name = name;
            Path = path;
            Slides = new Slides(this);
            SlideMaster = new Master(this);
            Tags = new Tags(this);
            PageSetup = new PageSetup(this);
            SlideShowSettings = new SlideShowSettings(this);
            Windows = new DocumentWindows();
            Windows.Add(new DocumentWindow(this));
        }

        public Application Application { get; }
        public object Parent { get { return Application; } }
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string FullName { get { return Path == "" ? Name : System.IO.Path.Combine(Path, Name); } }
        public MsoTriState Saved { get; set; } = MsoTriState.msoTrue;
        public MsoTriState ReadOnly { get; internal set; } = MsoTriState.msoFalse;
        public Slides Slides { get; }
        public Master SlideMaster { get; }
        public Tags Tags { get; }
        public PageSetup PageSetup { get; }
        public SlideShowSettings SlideShowSettings { get; }
        public SlideShowWindow SlideShowWindow { get; internal set; }
        public DocumentWindows Windows { get; }
        public MsoTriState HasTitleMaster { get { return MsoTriState.msoFalse; } }

        /// <summary>Brings linked pictures and objects up to date.</summary>
        public void UpdateLinks()
        {
            foreach (Slide s in Slides.Items)
                foreach (Shape sh in s.Shapes.Items)
                    if (sh.LinkFormat.SourceFullName != "") sh.LinkFormat.Update();
        }

        internal int NextShapeId = 1;
        internal int NextSlideId = 256;

        internal void Changed() { Saved = MsoTriState.msoFalse; }

        public void Save()
        {
            if (Path == "") throw new COMException("Presentation " + Name + " has no file yet: use SaveAs.");
            SaveAs(FullName);
        }

        private static readonly Dictionary<PpSaveAsFileType, string> Extensions = new Dictionary<PpSaveAsFileType, string> {
            { PpSaveAsFileType.ppSaveAsShow, ".ppsx" }, { PpSaveAsFileType.ppSaveAsPDF, ".pdf" }, { PpSaveAsFileType.ppSaveAsJPG, ".jpg" },
            { PpSaveAsFileType.ppSaveAsPNG, ".png" }, { PpSaveAsFileType.ppSaveAsMP4, ".mp4" }, { PpSaveAsFileType.ppSaveAsWMV, ".wmv" } };

        public void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsDefault, MsoTriState EmbedTrueTypeFonts = MsoTriState.msoFalse)
        {
            // As the host: a name without the format's extension gets it, and pictures go one a slide
            // into a folder of that name.
            string ext;
            if (Extensions.TryGetValue(FileFormat, out ext) && !FileName.EndsWith(ext, StringComparison.OrdinalIgnoreCase))
            {
                if (FileFormat == PpSaveAsFileType.ppSaveAsJPG || FileFormat == PpSaveAsFileType.ppSaveAsPNG)
                {
                    Directory.CreateDirectory(FileName);
                    for (int i = 1; i <= Slides.Count; i++) PresentationFile.Write(this, System.IO.Path.GetFullPath(System.IO.Path.Combine(FileName, "Slide" + i + ext)));
                    return;
                }
                FileName += ext;
            }
            if (!IsPresentationFormat(FileFormat))
            {
                // An export (PDF, pictures, video): the stand-in renders nothing and writes its own format.
                PresentationFile.Write(this, System.IO.Path.GetFullPath(FileName));
                return;
            }
            if (Application.OnBeforeSave(this)) return;
            string full = System.IO.Path.GetFullPath(FileName);
            PresentationFile.Write(this, full);
            Name = System.IO.Path.GetFileName(full);
            Path = System.IO.Path.GetDirectoryName(full);
            Saved = MsoTriState.msoTrue;
            Application.OnSave(this);
        }

        private static bool IsPresentationFormat(PpSaveAsFileType f)
        {
            return f == PpSaveAsFileType.ppSaveAsDefault || f == PpSaveAsFileType.ppSaveAsPresentation || f == PpSaveAsFileType.ppSaveAsShow || f == PpSaveAsFileType.ppSaveAsOpenXMLPresentation;
        }

        public void SaveCopyAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsDefault, MsoTriState EmbedTrueTypeFonts = MsoTriState.msoFalse)
        {
            PresentationFile.Write(this, System.IO.Path.GetFullPath(FileName));
        }

        public void Close()
        {
            if (SlideShowWindow != null) SlideShowWindow.View.Exit();
            Application.OnClose(this);
        }

        public DocumentWindow NewWindow()
        {
            var w = new DocumentWindow(this);
            Windows.Add(w);
            Application.Activate(w);
            return w;
        }
    }

    public class PageSetup
    {
        private readonly Presentation _pres;
        internal PageSetup(Presentation pres) { _pres = pres; }
        public float SlideWidth { get; set; } = 960f;
        public float SlideHeight { get; set; } = 540f;
    }

    public class Master
    {
        internal Master(Presentation pres) { Parent = pres; Shapes = new Shapes(pres, this); }
        public Presentation Parent { get; }
        public Shapes Shapes { get; }
        public string Name { get; set; } = "Office Theme";
    }

    public class Slides : IEnumerable
    {
        private readonly Presentation _pres;
        internal readonly List<Slide> Items = new List<Slide>();

        internal Slides(Presentation pres) { _pres = pres; }

        public int Count { get { return Items.Count; } }
        public Presentation Parent { get { return _pres; } }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }

        public Slide this[object index]
        {
            get
            {
                if (index is string s) return Items.First(x => string.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase));
                int i = Convert.ToInt32(index);
                if (i < 1 || i > Items.Count) throw new COMException("Slides (unknown member) : Integer out of range. " + i + " is not in the valid range of 1 to " + Items.Count + ".");
                return Items[i - 1];
            }
        }


        public Slide FindBySlideID(int SlideID) { return Items.First(s => s.SlideID == SlideID); }

        /// <summary>
        /// Layout is ignored, so the new slide stays ppLayoutBlank with no placeholders; the host
        /// builds the slide on the layout given.
        /// </summary>
        public Slide Add(int Index, PpSlideLayout Layout = PpSlideLayout.ppLayoutBlank)
        {
            var s = new Slide(_pres, _pres.NextSlideId++);
            Insert(Index, s);
            _pres.Application.OnNewSlide(s);
            return s;
        }

        internal void Insert(int index, Slide s)
        {
            // Here an index outside 1 to Count+1 appends the slide, also for Add and MoveTo,
            // whereas the host raises an out-of-range error.
            if (index < 1 || index > Items.Count + 1) index = Items.Count + 1;
            Items.Insert(index - 1, s);
            _pres.Changed();
        }

        public SlideRange Range(object Index = null)
        {
            if (Index == null) return new SlideRange(Items.ToList());
            if (Index is Array a) return new SlideRange(a.Cast<object>().Select(i => this[i]).ToList());
            return new SlideRange(new List<Slide> { this[Index] });
        }

        /// <summary>Pastes the slides last copied with Slide.Copy or SlideRange.Copy.</summary>
        public SlideRange Paste(int Index = -1)
        {
            var copies = new List<Slide>();
            int at = Index < 1 ? Items.Count + 1 : Index;
            foreach (Slide s in Clipboard.Slides)
            {
                Slide c = s.CloneInto(_pres);
                Insert(at++, c);
                copies.Add(c);
            }
            return new SlideRange(copies);
        }
    }

    internal static class Clipboard
    {
        /// <summary>
        /// Holds the live objects, not snapshots: changes made after Copy show up in later pastes,
        /// and a slide deleted after Copy still pastes, unlike the host, which copies at Copy time.
        /// </summary>
        internal static List<Slide> Slides = new List<Slide>();
        internal static List<Shape> Shapes = new List<Shape>();
        internal static Shape Format, Animation;
    }

    public class SlideRange : IEnumerable
    {
        private readonly List<Slide> _items;
        internal SlideRange(List<Slide> items) { _items = items; }

        public int Count { get { return _items.Count; } }
        public Slide this[object index] { get { return _items[Convert.ToInt32(index) - 1]; } }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
        public int SlideIndex { get { return _items[0].SlideIndex; } }
        public int SlideNumber { get { return _items[0].SlideNumber; } }
        public int SlideID { get { return _items[0].SlideID; } }
        public string Name { get { return _items[0].Name; } }
        public Shapes Shapes { get { return _items[0].Shapes; } }
        public Tags Tags { get { return _items[0].Tags; } }
        public SlideShowTransition SlideShowTransition { get { return _items[0].SlideShowTransition; } }

        /// <summary>Copies of the slides, each placed after the last one of the range.</summary>
        public SlideRange Duplicate()
        {
            Presentation pres = _items[0].Parent;
            int at = _items.Max(s => s.SlideIndex) + 1;
            var copies = new List<Slide>();
            foreach (Slide s in _items)
            {
                Slide c = s.CloneInto(pres);
                pres.Slides.Insert(at++, c);
                copies.Add(c);
            }
            return new SlideRange(copies);
        }

        public void Delete() { foreach (Slide s in _items.ToList()) s.Delete(); }
        public void Copy() { Clipboard.Slides = _items.ToList(); }
        /// <summary>
        /// Moves only the range's first slide; the host moves every slide of the range.
        /// </summary>
        public void MoveTo(int toPos) { _items[0].MoveTo(toPos); }
    }

    public class SlideShowTransition
    {
        private readonly Slide _slide;
        internal SlideShowTransition(Slide slide) { _slide = slide; }
        private MsoTriState _hidden = MsoTriState.msoFalse;
        public MsoTriState Hidden { get { return _hidden; } set { _hidden = value; _slide.Parent.Changed(); } }
        public float AdvanceTime { get; set; }
        public MsoTriState AdvanceOnTime { get; set; } = MsoTriState.msoFalse;
        public MsoTriState AdvanceOnClick { get; set; } = MsoTriState.msoTrue;
    }

    public class Slide
    {
        internal Slide(Presentation pres, int id)
        {
            Parent = pres;
            SlideID = id;
            Name = "Slide" + id;
            Shapes = new Shapes(pres, this);
            Tags = new Tags(pres);
            SlideShowTransition = new SlideShowTransition(this);
            TimeLine = new TimeLine();
        }

        public Presentation Parent { get; }
        public Application Application { get { return Parent.Application; } }
        public int SlideID { get; }
        public string Name { get; set; }
        public int SlideIndex { get { return Parent.Slides.Items.IndexOf(this) + 1; } }
        public int SlideNumber { get { return SlideIndex; } }
        public Shapes Shapes { get; }
        public Tags Tags { get; }
        public SlideShowTransition SlideShowTransition { get; }
        public TimeLine TimeLine { get; }
        public Master Master { get { return Parent.SlideMaster; } }
        public PpSlideLayout Layout { get; set; } = PpSlideLayout.ppLayoutBlank;

        /// <summary>
        /// Only drops the slide from the list; the Slide object stays usable and its SlideIndex
        /// becomes 0, whereas the host fails on a deleted slide.
        /// </summary>
        public void Delete() { Parent.Slides.Items.Remove(this); Parent.Changed(); }
        public void Copy() { Clipboard.Slides = new List<Slide> { this }; }
        public SlideRange Duplicate() { return new SlideRange(new List<Slide> { this }).Duplicate(); }
        /// <summary>
        /// Does nothing here; the host selects the slide in the active window.
        /// </summary>
        public void Select() { }

        public void MoveTo(int toPos)
        {
            Parent.Slides.Items.Remove(this);
            Parent.Slides.Insert(toPos, this);
        }

        internal Slide CloneInto(Presentation pres)
        {
            // Copies layout, tags, transition and shapes but not the TimeLine's effects, so
            // duplicated and pasted slides lose their animations, which the host keeps.
            var c = new Slide(pres, pres.NextSlideId++) { Layout = Layout };
            Tags.CopyTo(c.Tags);
            c.SlideShowTransition.Hidden = SlideShowTransition.Hidden;
            c.SlideShowTransition.AdvanceTime = SlideShowTransition.AdvanceTime;
            c.SlideShowTransition.AdvanceOnTime = SlideShowTransition.AdvanceOnTime;
            c.SlideShowTransition.AdvanceOnClick = SlideShowTransition.AdvanceOnClick;
            foreach (Shape s in Shapes.Items) c.Shapes.Items.Add(s.CloneInto(pres, c.Shapes));
            return c;
        }
    }

    public class TimeLine
    {
        public Sequence MainSequence { get; } = new Sequence();
    }

    public class Sequence : IEnumerable
    {
        private readonly List<Effect> _effects = new List<Effect>();
        public int Count { get { return _effects.Count; } }
        public Effect this[int index] { get { return _effects[index - 1]; } }
        public IEnumerator GetEnumerator() { return _effects.ToList().GetEnumerator(); }

        /// <summary>
        /// Level and Index are ignored and the effect is always appended; the host inserts it at
        /// Index when one is given.
        /// </summary>
        public Effect AddEffect(Shape Shape, MsoAnimEffect effectId, MsoAnimateByLevel Level = MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType trigger = MsoAnimTriggerType.msoAnimTriggerOnPageClick, int Index = -1)
        {
            var e = new Effect(this) { Shape = Shape, EffectType = effectId };
            e.Timing.TriggerType = trigger;
            _effects.Add(e);
            return e;
        }

        internal void Remove(Effect e) { _effects.Remove(e); }
    }

    public class Effect
    {
        private readonly Sequence _seq;
        internal Effect(Sequence seq) { _seq = seq; }
        public Shape Shape { get; set; }
        public MsoAnimEffect EffectType { get; set; }
        public Timing Timing { get; } = new Timing();
        public EffectParameters EffectParameters { get; } = new EffectParameters();
        public void Delete() { _seq.Remove(this); }
    }

    public class Timing
    {
        public MsoAnimTriggerType TriggerType { get; set; }
        public float Duration { get; set; }
        public float TriggerDelayTime { get; set; }
    }

    public class EffectParameters
    {
        public MsoAnimDirection Direction { get; set; }
    }
}
