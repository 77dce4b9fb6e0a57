/*
 * Exercises Run on whole presentations built from XML. Scripts live in slide comments marked by
 * Host.Script, and Host.Run clicks Run, answers its question and returns the debug text. The tests
 * check which comments and slides run, running on a copy, showing Excel during a run, each
 * built-in's effect on shapes, tables, notes and charts, the errors the built-ins report, and that
 * variables and the open workbook carry from one script to the next.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace OfficeLinkPPT.Tests
{
    /// <summary>The Run button, running scripts kept in slide comments.</summary>
    public class RunTests
    {
        /// <summary>
        /// A prefix that opens the test workbook; scripts that use cells start with it.
        /// </summary>
        static readonly string Open = "OpenExcel(\"" + Host.Book + "\");\n";

        /// <summary>
        /// Slide 1 holds a marked script, an unmarked comment and an empty one. Only the marked
        /// ones run, so the debug text lists one comment per slide and the 'x' replacement never
        /// happens.
        /// </summary>
        static string TwoSlides = "<Slide><Shape Name='T' Left='0' Top='0' Width='10' Height='10'>one {n}</Shape>"
            + Host.Script(Open + "Replace(\"{n}\", \"first\");\nCloseExcel();")
            + "<Comment Author='Hanako' AuthorIndex='2'>Replace(\"{n}\", \"x\");</Comment><Comment Author='Jiro' AuthorIndex='3'></Comment></Slide>"
            + "<Slide><Shape Name='T' Left='0' Top='0' Width='10' Height='10'>two {n}</Shape>"
            + Host.Script(Open + "Replace(\"{n}\", \"second\");\nCloseExcel();") + "</Slide>";

        [Fact]
        public void RunExecutesEachMarkedCommentOnItsOwnSlide()
        {
            RbnOfficeLink ribbon = Host.Start(TwoSlides);
            string debug = Host.Run(ribbon);
            Assert.True(Host.DebugWindow.Visible);
            Assert.Equal("one first", Host.Text("T", 1));
            Assert.Equal("two second", Host.Text("T", 2));
            // Each marked comment logs its slide, its author with the index, and then the parse
            // and execute phases.
            Assert.Equal("=== START ===\r\nSlide:1\r\nComment:Taro(1)\r\nParse phase\r\nExecute phase\r\n"
                + "Slide:2\r\nComment:Taro(1)\r\nParse phase\r\nExecute phase\r\n=== END ===\n\r\n", debug);
        }

        [Fact]
        public void RunOnTheShownSlideOnly()
        {
            RbnOfficeLink ribbon = Host.Start(TwoSlides);
            Host.App.ActivePresentation.Slides[2].Select();
            // With the second slide shown and this box checked, only slide 2's script runs and
            // slide 1 keeps '{n}'.
            ribbon.chkNowSlide.Checked = true;
            Host.Run(ribbon);
            Assert.Equal("one {n}", Host.Text("T", 1));
            Assert.Equal("two second", Host.Text("T", 2));
        }

        [Fact]
        public void RunOnAnUntitledCopyLeavesTheFilesPresentationAlone()
        {
            RbnOfficeLink ribbon = Host.Start(TwoSlides);
            PowerPoint.Presentation original = Host.App.ActivePresentation;
            // The scripts run on a new presentation that becomes active, while the file's
            // presentation keeps '{n}'.
            ribbon.chkCopy.Checked = true;
            Host.Run(ribbon);
            Assert.NotSame(original, Host.App.ActivePresentation);
            Assert.Equal("two second", Host.Text("T", 2));
            Assert.Equal("two {n}", original.Slides[2].Shapes.Item("T").TextFrame.TextRange.Text);

            Host.Shape("T").Name = "Edited";
            bool warned = false;
            // After the copy is edited, a second Run answers Yes and then OK to a warning; no new
            // copy is made, and no slide runs after the last START.
            Host.Answer(DialogResult.Yes);
            Host.Answer(DialogResult.OK, f => warned = true);
            ribbon.btnRun.PerformClick();
            Assert.True(warned);
            Assert.Equal(2, Host.App.Presentations.Count);
            Assert.DoesNotContain("Slide:", Host.Debug.Substring(Host.Debug.LastIndexOf("START")));
        }

        [Fact]
        public void ViewShowsExcelWhileTheScriptsRun()
        {
            RbnOfficeLink ribbon = Host.Start("<Slide>" + Host.Script(Open + "Print(\"look\");\nCloseExcel();") + "</Slide>");
            ribbon.chkView.Checked = true;
            bool shown = false;
            Host.Answer(DialogResult.Yes);
            // The check runs inside the OK answer, while Print's dialog holds the script, so the
            // workbook's window must be visible at that moment.
            Host.Answer(DialogResult.OK, f => shown = Application.OpenForms.Cast<Form>().Any(w => w.Visible && w.Text == Path.GetFileName(Host.Book)));
            ribbon.btnRun.PerformClick();
            Assert.True(shown);
        }

        [Fact]
        public void BuiltInsBringExcelIntoTheSlide()
        {
            RbnOfficeLink ribbon = Host.Start("<Slide><Shape Name='T' Left='0' Top='0' Width='10' Height='10'>{a} {b}</Shape>"
                + "<Table Name='Tbl' Left='0' Top='0' Width='10' Height='10'><Row><Cell>x</Cell><Cell>{a}</Cell></Row></Table>"
                + "<Shape Name='Chart area' Left='5' Top='6' Width='70' Height='80'>c</Shape><Notes><Shape Name='N'>say {a}</Shape></Notes>"
                + Host.Script("OpenExcel(\"missing.xml\");\n" + Open + "SelectSheet(\"Second\");\nReplace(\"{a}\", @\"A1\");\n"
                    + "SelectSheet(\"Sheet1\");\nReplace(\"{b}\", @\"A1\");\nSetExcelObject(\"Chart area\", \"Chart 1\");\n"
                    + "SetExcelObject(\"Chart area\", \"Chart 9\");\nReplace(\"{a}\");\nCloseExcel();\nReplace(\"{b}\", \"late\");")
                + "</Slide>");
            // The missing file is reported and the script goes on. Replace fills '{a}' with
            // Second's A1 'two' in the shape, the table cell and the notes page, and '{b}' takes
            // Sheet1's A1, 7. The chart lands as the last shape with Chart area's geometry, and
            // the unknown chart and the one-argument Replace are reported.
            string debug = Host.Run(ribbon);
            Assert.Equal("two 7", Host.Text("T"));
            Assert.Equal("two", Host.Shape("Tbl").Table.Cell(1, 2).Shape.TextFrame.TextRange.Text);
            Assert.Equal("say two", Host.App.ActivePresentation.Slides[1].NotesPage.Shapes.Item("N").TextFrame.TextRange.Text);
            PowerPoint.Shape chart = Host.App.ActivePresentation.Slides[1].Shapes.Cast<PowerPoint.Shape>().Last();
            Assert.Equal(new[] { 5f, 6f, 70f, 80f }, new[] { chart.Left, chart.Top, chart.Width, chart.Height });
            Assert.Contains("File not found (missing.xml)", debug);
            Assert.Contains("Excel Object not found. (Chart 9)", debug);
            Assert.Contains("Invalid parameter 'Replace()'", debug);
        }

        [Fact]
        public void SetPictureFileAndPrint()
        {
            string picture = Path.GetTempFileName();
            RbnOfficeLink ribbon = Host.Start("<Slide><Shape Name='Logo' Left='1' Top='2' Width='3' Height='4'>L</Shape>"
                + Host.Script("SetPictureFile(\"Logo\", \"" + picture + "\");\nSetPictureFile(\"Logo\", \"nofile.png\");\n"
                    + "Print(\"hello\", \"Cap\");") + "</Slide>");
            string caption = null;
            Host.Answer(DialogResult.Yes);
            Host.Answer(DialogResult.OK, f => caption = f.Text);
            ribbon.btnRun.PerformClick();
            // Print's dialog takes its second argument as the caption. Only the missing picture
            // file gives an error, and the added picture takes Logo's left, top, width and height.
            Assert.Equal("Cap", caption);
            Assert.Equal(1, Host.Debug.Split('\n').Count(l => l.StartsWith("Execute error. 'SetPictureFile()'")));
            PowerPoint.Shape added = Host.App.ActivePresentation.Slides[1].Shapes.Cast<PowerPoint.Shape>().Last();
            Assert.Equal(new[] { 1f, 2f, 3f, 4f }, new[] { added.Left, added.Top, added.Width, added.Height });
        }

        [Fact]
        public void CellsAreReadAndWrittenAndVariablesCarryToTheNextScript()
        {
            RbnOfficeLink ribbon = Host.Start("<Slide><Shape Name='T' Left='0' Top='0' Width='10' Height='10'>{v}</Shape>"
                + Host.Script(Open + "v = @\"B3\" + 1;\n@\"D4\" = v;") + "</Slide><Slide>"
                + "<Shape Name='T' Left='0' Top='0' Width='10' Height='10'>{v}</Shape>"
                + Host.Script("Replace(\"{v}\", v + \"/\" + @\"D4\");\nCloseExcel();") + "</Slide>");
            Host.Run(ribbon);
            // Slide 1 computes v = 1234 + 1 and writes it to D4 without closing Excel. Slide 2's
            // script never opens a workbook, yet it still reads D4 and still sees v, giving
            // '1235/1235'.
            Assert.Equal("1235/1235", Host.Text("T", 2));
        }
    }
}
