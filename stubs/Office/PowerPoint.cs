// Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint), for machines without
// PowerPoint. A presentation is read from, and printed in, the presentation file format of README.md.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Presentations live in memory as objects rebuilt from XML and turned back into XML for
    /// printing; nothing is saved, events come only through RaiseWindowActivate, and unknown names
    /// give null where PowerPoint throws.
    /// </summary>
    public enum PpViewType { ppViewSlide = 1, ppViewNotesPage = 3, ppViewNormal = 9, ppViewThumbnails = 11 }

    public enum PpPasteDataType { ppPasteDefault = 0, ppPasteBitmap = 1, ppPasteEnhancedMetafile = 2, ppPasteMetafilePicture = 3 }

    public enum PpSelectionType { ppSelectionNone = 0, ppSelectionSlides = 1, ppSelectionShapes = 2 }

    public delegate void EApplication_WindowActivateEventHandler(Presentation Pres, DocumentWindow Wn);

    public class Application
    {
        public Application() { Presentations = new Presentations(this); }
        public Presentations Presentations { get; }
        public DocumentWindow ActiveWindow { get; private set; }
        public Presentation ActivePresentation => ActiveWindow?.Presentation;
        public event EApplication_WindowActivateEventHandler WindowActivate;

        /// <summary>The window comes to the front, as when the user clicks it.</summary>
        public void RaiseWindowActivate(DocumentWindow Wn)
        {
            ActiveWindow = Wn;
            WindowActivate?.Invoke(Wn.Presentation, Wn);
        }
    }

    public class Presentations : IEnumerable
    {
        readonly Application app;
        readonly List<Presentation> list = new List<Presentation>();
        internal Presentations(Application app) { this.app = app; }

        public int Count => list.Count;
        /// <summary>
        /// A name that is not open gives null, where PowerPoint throws.
        /// </summary>
        public Presentation this[object Index] =>
            Index is string ? list.Find(p => p.Name == (string)Index) : list[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => list.GetEnumerator();

        public Presentation Open(string FileName, MsoTriState Untitled = MsoTriState.msoFalse)
        {
            var p = new Presentation(XElement.Load(FileName));
            p.FullName = p.Name = "Presentation " + (list.Count + 1);
            if (Untitled != MsoTriState.msoTrue)
            {
                p.FullName = Path.GetFullPath(FileName);
                p.Name = Path.GetFileName(FileName);
            }
            list.Add(p);
            app.RaiseWindowActivate(p.Window);
            return p;
        }
    }

    public class Presentation
    {
        readonly string savedXml;
        internal readonly DocumentWindow Window;

        internal Presentation(XElement x)
        {
            Slides = new Slides();
            foreach (XElement s in x.Elements("Slide")) Slides.list.Add(new Slide(this, s, Slides.Count + 1));
            // Saved compares against this snapshot, so changes that ToXml leaves out, such as
            // LockAspectRatio or the view, never count, and undoing an edit by hand makes the
            // presentation saved again; in PowerPoint Saved is also settable.
            savedXml = ToXml().ToString();
            Window = new DocumentWindow(this);
        }

        public string Name { get; internal set; }
        public string FullName { get; internal set; }
        public Slides Slides { get; }
        /// <summary>msoFalse once anything differs from what was read.</summary>
        public MsoTriState Saved => ToXml().ToString() == savedXml ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        public XElement ToXml() => new XElement("Presentation", Slides.list.Select(s => s.ToXml()));
    }

    public class Slides : IEnumerable
    {
        internal readonly List<Slide> list = new List<Slide>();
        public int Count => list.Count;
        public Slide this[int Index] => list[Index - 1];
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Slide
    {
        internal readonly Presentation Presentation;

        internal Slide(Presentation p, XElement x, int index)
        {
            Presentation = p;
            SlideIndex = index;
            Shapes = new Shapes(this, x.Elements().Where(e => e.Name != "Notes" && e.Name != "Comment"));
            NotesPage = new NotesPage { Shapes = new Shapes(this, x.Elements("Notes").Elements()) };
            Comments = x.Elements("Comment").Select(c => new Comment
            {
                Author = (string)c.Attribute("Author"),
                AuthorIndex = (int?)c.Attribute("AuthorIndex") ?? 0,
                Text = c.Value
            }).ToList();
        }

        public int SlideIndex { get; }
        public Shapes Shapes { get; }
        public NotesPage NotesPage { get; }
        public List<Comment> Comments { get; }

        /// <summary>Shows the slide in its presentation's window; no shape stays selected.</summary>
        public void Select()
        {
            Presentation.Window.View.Slide = this;
            Presentation.Window.Selection = new Selection(new List<Shape>());
        }

        internal XElement ToXml() => new XElement("Slide", Shapes.list.Select(s => s.ToXml()),
            NotesPage.Shapes.Count > 0 ? new XElement("Notes", NotesPage.Shapes.list.Select(s => s.ToXml())) : null,
            Comments.Select(c => new XElement("Comment", new XAttribute("Author", c.Author ?? ""),
                new XAttribute("AuthorIndex", c.AuthorIndex), c.Text)));
    }

    public class NotesPage
    {
        public Shapes Shapes { get; internal set; }
    }

    public class Comment
    {
        public string Author { get; internal set; }
        public int AuthorIndex { get; internal set; }
        public string Text { get; internal set; }
    }

    public class Shapes : IEnumerable
    {
        readonly Slide slide;
        internal readonly List<Shape> list;

        internal Shapes(Slide slide, IEnumerable<XElement> shapes)
        {
            this.slide = slide;
            list = shapes.Select(e => new Shape(slide, e)).ToList();
        }

        public int Count => list.Count;
        public IEnumerator GetEnumerator() => list.GetEnumerator();
        /// <summary>
        /// Gives null for an unknown name, where PowerPoint throws; a number matches only a shape
        /// so named, not a position.
        /// </summary>
        public Shape Item(object Index) => list.Find(s => s.Name == Index.ToString());

        /// <summary>
        /// LinkToFile and SaveWithDocument are ignored, and the size is stored as given, without
        /// PowerPoint's use of the picture's own size for -1.
        /// </summary>
        public Shape AddPicture(string FileName, MsoTriState LinkToFile, MsoTriState SaveWithDocument,
            float Left, float Top, float Width, float Height)
        {
            if (!File.Exists(FileName)) throw new FileNotFoundException("The picture is not there.", FileName);
            return Add("Picture", Left, Top, Width, Height, new XAttribute("File", FileName));
        }

        /// <summary>Adds the clipboard's picture, or its text as a text shape.</summary>
        public ShapeRange Paste()
        {
            Shape shape;
            if (Clipboard.ContainsImage())
            {
                // Mono's clipboard may answer ContainsImage but give no image: a default box then.
                var image = Clipboard.GetImage();
                shape = Add("Picture", 0, 0, image?.Width ?? 100, image?.Height ?? 100);
            }
            else if (Clipboard.ContainsText())
                shape = Add("Shape", 0, 0, 200, 50, Clipboard.GetText());
            else
                throw new InvalidOperationException("The clipboard is empty.");
            return new ShapeRange(new List<Shape> { shape });
        }

        Shape Add(string kind, float left, float top, float width, float height, object content = null)
        {
            var shape = new Shape(slide, new XElement(kind, new XAttribute("Name", kind + " " + (list.Count + 1)),
                new XAttribute("Left", left), new XAttribute("Top", top),
                new XAttribute("Width", width), new XAttribute("Height", height), content));
            list.Add(shape);
            return shape;
        }
    }

    public class Shape
    {
        readonly Slide slide;
        readonly string kind, file;

        internal Shape(Slide slide, XElement x)
        {
            this.slide = slide;
            kind = x.Name.LocalName;
            file = (string)x.Attribute("File");
            Name = (string)x.Attribute("Name");
            Left = (float?)x.Attribute("Left") ?? 0;
            Top = (float?)x.Attribute("Top") ?? 0;
            Width = (float?)x.Attribute("Width") ?? 0;
            Height = (float?)x.Attribute("Height") ?? 0;
            if (kind == "Shape" || kind == "Cell") TextFrame = new TextFrame { TextRange = new TextRange { Text = x.Value } };
            if (kind == "Table") Table = new Table(x.Elements("Row").Select(r => r.Elements("Cell").Select(c => new Shape(slide, c)).ToList()).ToList());
        }

        public string Name { get; set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        /// <summary>
        /// Only stored: changing Width leaves Height alone even when it is msoTrue, unlike
        /// PowerPoint.
        /// </summary>
        public MsoTriState LockAspectRatio { get; set; }
        public MsoTriState HasTextFrame => TextFrame != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextFrame TextFrame { get; }
        public MsoTriState HasTable => Table != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public Table Table { get; }

        public void Select() => slide.Presentation.Window.Selection = new Selection(new List<Shape> { this });

        internal XElement ToXml()
        {
            if (kind == "Cell") return new XElement("Cell", TextFrame.TextRange.Text);
            return new XElement(kind, new XAttribute("Name", Name ?? ""),
                new XAttribute("Left", Left), new XAttribute("Top", Top),
                new XAttribute("Width", Width), new XAttribute("Height", Height),
                file != null ? new XAttribute("File", file) : null,
                TextFrame?.TextRange.Text,
                Table?.rows.Select(r => new XElement("Row", r.Select(c => c.ToXml()))));
        }
    }

    public class TextFrame
    {
        public TextRange TextRange { get; internal set; }
    }

    public class TextRange
    {
        public string Text { get; set; }
        /// <summary>The 1-based position of the range's first character, and its number of characters.</summary>
        public int Start { get; private set; } = 1;
        public int Length => Text.Length;

        /// <summary>Replaces the first occurrence after the After'th character; the new text's range, or null where the text is not there or is empty.</summary>
        public TextRange Replace(string FindWhat, string ReplaceWhat, int After = 0)
        {
            // Matching is ordinal and so case-sensitive, where PowerPoint's Replace ignores case
            // unless MatchCase is msoTrue, which this stub does not take.
            int at = FindWhat.Length > 0 ? Text.IndexOf(FindWhat, After, StringComparison.Ordinal) : -1;
            if (at < 0) return null;
            Text = Text.Substring(0, at) + ReplaceWhat + Text.Substring(at + FindWhat.Length);
            return new TextRange { Text = ReplaceWhat, Start = at + 1 };
        }
    }

    public class Table
    {
        internal readonly List<List<Shape>> rows;
        internal Table(List<List<Shape>> rows) { this.rows = rows; }

        public Rows Rows => new Rows { Count = rows.Count };
        public Columns Columns => new Columns { Count = rows.Count == 0 ? 0 : rows.Max(r => r.Count) };
        public Cell Cell(int Row, int Column) => new Cell { Shape = rows[Row - 1][Column - 1] };
    }

    public class Rows
    {
        public int Count { get; internal set; }
    }

    public class Columns
    {
        public int Count { get; internal set; }
    }

    public class Cell
    {
        public Shape Shape { get; internal set; }
    }

    public class DocumentWindow
    {
        internal DocumentWindow(Presentation p)
        {
            Presentation = p;
            View = new View { Slide = p.Slides.Count > 0 ? p.Slides[1] : null };
            Selection = new Selection(new List<Shape>());
        }

        public Presentation Presentation { get; }
        /// <summary>
        /// Setting it changes neither View nor Panes, which always lists the three panes of normal
        /// view, where PowerPoint has a single pane outside it.
        /// </summary>
        public PpViewType ViewType { get; set; } = PpViewType.ppViewNormal;
        /// <summary>The panes of normal view: thumbnails, the slide, the notes.</summary>
        public List<Pane> Panes => new List<Pane> { null, new Pane { ViewType = PpViewType.ppViewThumbnails },
            new Pane { ViewType = PpViewType.ppViewSlide }, new Pane { ViewType = PpViewType.ppViewNotesPage } };
        public View View { get; }
        public Selection Selection { get; internal set; }
    }

    public class Pane
    {
        public PpViewType ViewType { get; internal set; }
    }

    public class View
    {
        public Slide Slide { get; internal set; }

        /// <summary>Adds what the clipboard holds to the shown slide and selects it.</summary>
        public void PasteSpecial(PpPasteDataType DataType = PpPasteDataType.ppPasteDefault)
        {
            ShapeRange pasted = Slide.Shapes.Paste();
            pasted[1].Select();
        }
    }

    public class Selection
    {
        readonly List<Shape> shapes;
        internal Selection(List<Shape> shapes) { this.shapes = shapes; }

        /// <summary>
        /// Only shapes or nothing is reported; slide and text selections never are.
        /// </summary>
        public PpSelectionType Type => shapes.Count > 0 ? PpSelectionType.ppSelectionShapes : PpSelectionType.ppSelectionNone;

        /// <summary>Throws where no shape is selected, as PowerPoint does.</summary>
        public ShapeRange ShapeRange => shapes.Count > 0 ? new ShapeRange(shapes) : throw new InvalidOperationException("No shape is selected.");
    }

    public class ShapeRange
    {
        readonly List<Shape> shapes;
        internal ShapeRange(List<Shape> shapes) { this.shapes = shapes; }

        public int Count => shapes.Count;
        public Shape this[int Index] => shapes[Index - 1];
        public MsoTriState LockAspectRatio { get => shapes[0].LockAspectRatio; set => shapes.ForEach(s => s.LockAspectRatio = value); }
        public float Left { get => shapes[0].Left; set => shapes.ForEach(s => s.Left = value); }
        public float Top { get => shapes[0].Top; set => shapes.ForEach(s => s.Top = value); }
        public float Width { get => shapes[0].Width; set => shapes.ForEach(s => s.Width = value); }
        public float Height { get => shapes[0].Height; set => shapes.ForEach(s => s.Height = value); }
    }
}
