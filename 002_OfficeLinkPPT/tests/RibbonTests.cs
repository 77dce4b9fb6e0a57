using System.Windows.Forms;
using Xunit;

namespace OfficeLinkPPT.Tests
{
    public class RibbonTests
    {
        const string Slide = "<Slide><Shape Name='Title' Left='10' Top='20' Width='300' Height='40'>Hello {x}</Shape>"
            + "<Comment Author='A' AuthorIndex='1'>//OFFICELINK\nx = 1 + 2 * 3;\nPrint(\"v\" + x);</Comment></Slide>";

        [Fact]
        public void SelectPutsTheSelectedShapesNameIntoTheNameBox()
        {
            RbnOfficeLink ribbon = Host.Start(Slide);
            Host.Shape("Title").Select();
            ribbon.btnSelect.PerformClick();
            Assert.Equal("Title", ribbon.edtName.Text);
        }

        [Fact]
        public void RunShowsTheScriptsLines()
        {
            RbnOfficeLink ribbon = Host.Start(Slide);
            string shown = null;
            Host.Answer(DialogResult.Yes);
            Host.Answer(DialogResult.OK, f => shown = f.Controls.Count + string.Join("|", System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<Control>(f.Controls), c => c.Text)));
            ribbon.btnRun.PerformClick();
            Assert.Equal("", Host.Debug.Controls[0].Text);
            Assert.Equal("", shown);
        }
    }
}
