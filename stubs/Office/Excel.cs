// Stand-in for Excel's object model (Microsoft.Office.Interop.Excel), for machines without Excel.
// A workbook is read from the workbook file format of README.md; nothing is written back.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// Workbooks are read once from XML and kept in memory: cells hold only text and shapes only
    /// names, and the window, copied pictures and charts show nothing of the workbook, unlike in
    /// Excel.
    /// </summary>
    public class Application
    {
        Form window;
        internal readonly List<Workbook> open = new List<Workbook>();

        public Application() { Workbooks = new Workbooks(this); }

        public bool DisplayAlerts { get; set; }
        public Workbooks Workbooks { get; }
        public Workbook ActiveWorkbook => open.LastOrDefault();
        public Worksheet ActiveSheet => ActiveWorkbook?.ActiveSheet;

        /// <summary>Shows a plain window titled with the active workbook's name.</summary>
        public bool Visible
        {
            get => window != null && window.Visible;
            set
            {
                if (value && window == null) window = new Form { Width = 400, Height = 200 };
                if (window == null) return;
                window.Text = ActiveWorkbook?.Name ?? "Excel";
                window.Visible = value;
            }
        }

        /// <summary>Closes every workbook and hides the window; with nothing open it does nothing.</summary>
        public void Quit()
        {
            if (open.Count == 0 && !Visible) return;
            open.Clear();
            Visible = false;
        }

        /// <summary>Every copy puts a blank picture on the clipboard.</summary>
        internal static void CopyBlankPicture() => Clipboard.SetImage(new Bitmap(120, 80));
    }

    public class Workbooks
    {
        readonly Application app;
        internal Workbooks(Application app) { this.app = app; }

        /// <summary>
        /// UpdateLinks and ReadOnly are ignored.
        /// </summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null)
        {
            var book = new Workbook(app, Path.GetFileName(Filename), XElement.Load(Filename));
            app.open.Add(book);
            return book;
        }
    }

    public class Workbook
    {
        readonly Application app;

        internal Workbook(Application app, string name, XElement x)
        {
            this.app = app;
            Name = name;
            Worksheets = new Sheets(x.Elements("Worksheet").Select(s => new Worksheet(this, s)).ToList());
            ActiveSheet = Worksheets[1];
        }

        public string Name { get; }
        public Sheets Worksheets { get; }
        public Worksheet ActiveSheet { get; internal set; }
        public void Close() => app.open.Remove(this);
    }

    public class Sheets
    {
        readonly List<Worksheet> list;
        internal Sheets(List<Worksheet> list) { this.list = list; }

        /// <summary>A sheet by name or by 1-based number; throws where there is none.</summary>
        public Worksheet this[object Index] =>
            Index is string ? list.First(s => s.Name == (string)Index) : list[Convert.ToInt32(Index) - 1];
    }

    public class Worksheet
    {
        readonly Workbook book;
        internal readonly Dictionary<string, string> cells = new Dictionary<string, string>();

        internal Worksheet(Workbook book, XElement x)
        {
            this.book = book;
            Name = (string)x.Attribute("Name");
            foreach (XElement c in x.Elements("Cell")) cells[((string)c.Attribute("Address")).ToUpperInvariant()] = c.Value;
            Shapes = new Shapes(x.Elements("Shape").Select(s => new Shape { Name = (string)s.Attribute("Name") }).ToList());
        }

        public string Name { get; }
        public Shapes Shapes { get; }
        public void Activate() => book.ActiveSheet = this;
        public Range Range(object Cell1) => new Range(this, Cell1.ToString());

        /// <summary>The shape of that name as a chart; throws where there is none.</summary>
        public ChartObject ChartObjects(object Index)
        {
            if (Shapes.Item(Index) == null) throw new ArgumentException("No chart named " + Index);
            return new ChartObject();
        }
    }

    public class Range
    {
        readonly Worksheet sheet;
        readonly List<string> addresses = new List<string>();

        /// <summary>A cell such as "B3" or a block such as "A1:C4"; throws on anything else.</summary>
        internal Range(Worksheet sheet, string address)
        {
            this.sheet = sheet;
            // Only plain references match; absolute ones such as "$A$1", whole rows or columns and
            // defined names, which Excel accepts, throw here.
            Match m = Regex.Match(address.ToUpperInvariant(), @"^([A-Z]+)([0-9]+)(?::([A-Z]+)([0-9]+))?$");
            if (!m.Success) throw new ArgumentException("Not a range: " + address);
            int c1 = Column(m.Groups[1].Value), r1 = int.Parse(m.Groups[2].Value);
            int c2 = m.Groups[3].Success ? Column(m.Groups[3].Value) : c1, r2 = m.Groups[4].Success ? int.Parse(m.Groups[4].Value) : r1;
            for (int r = Math.Min(r1, r2); r <= Math.Max(r1, r2); r++)
                for (int c = Math.Min(c1, c2); c <= Math.Max(c1, c2); c++)
                    addresses.Add(Letters(c) + r);
        }

        static int Column(string letters) => letters.Aggregate(0, (n, ch) => n * 26 + ch - 'A' + 1);
        static string Letters(int column) => column == 0 ? "" : Letters((column - 1) / 26) + (char)('A' + (column - 1) % 26);

        /// <summary>The top-left cell's text, "" where empty.</summary>
        public object Text => sheet.cells.TryGetValue(addresses[0], out string text) ? text : "";

        /// <summary>
        /// Reading gives the top-left cell's text even for a block, where Excel gives a
        /// two-dimensional array and numbers as doubles; writing stores text in every cell without
        /// parsing it.
        /// </summary>
        public object Value2
        {
            get => Text;
            set { foreach (string a in addresses) sheet.cells[a] = Convert.ToString(value); }
        }

        public void CopyPicture() => Application.CopyBlankPicture();
    }

    public class Shapes
    {
        readonly List<Shape> list;
        internal Shapes(List<Shape> list) { this.list = list; }
        /// <summary>
        /// Gives null for an unknown name, where Excel throws, and a number matches only a shape of
        /// that name, not a position.
        /// </summary>
        public Shape Item(object Index) => list.Find(s => s.Name == Index.ToString());
    }

    public class Shape
    {
        public string Name { get; internal set; }
        public void Copy() => Application.CopyBlankPicture();
        public void CopyPicture() => Application.CopyBlankPicture();
    }

    public class ChartObject
    {
        /// <summary>Selecting a chart changes nothing that the stand-in shows.</summary>
        public void Select() { }
    }
}
