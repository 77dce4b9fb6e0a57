/*
 * Drives the ribbon's buttons and keys against a slide holding the shapes Title and Box. The tests
 * check shape names, the geometry of pasted pictures, the About dialog, and which parts of the tab
 * each view shows.
 */
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace OfficeLinkPPT.Tests
{
    public class RibbonTests
    {
        const string Slide = "<Slide><Shape Name='Title' Left='10' Top='20' Width='300' Height='40'>Hello</Shape>"
            + "<Shape Name='Box' Left='50' Top='60' Width='120' Height='90'>Box</Shape></Slide>";

        [Fact]
        public void SelectPutsTheSelectedShapesNameIntoTheNameBox()
        {
            RbnOfficeLink ribbon = Host.Start(Slide);
            Host.Shape("Title").Select();
            ribbon.btnSelect.PerformClick();
            Assert.Equal("Title", ribbon.edtName.Text);

            // Selecting the slide leaves no shape selected, so the name box is emptied.
            Host.App.ActivePresentation.Slides[1].Select();
            ribbon.btnSelect.PerformClick();
            Assert.Equal("", ribbon.edtName.Text);
        }

        [Fact]
        public void UpdateRenamesTheSelectedShapeToTheTrimmedName()
        {
            RbnOfficeLink ribbon = Host.Start(Slide);
            Host.Shape("Title").Select();
            // The surrounding spaces are trimmed, so the shape becomes 'Heading' and 'Title' no
            // longer resolves.
            ribbon.edtName.Text = "  Heading ";
            ribbon.btnUpdate.PerformClick();
            Assert.NotNull(Host.Shape("Heading"));
            Assert.Null(Host.Shape("Title"));
        }

        [Fact]
        public void FitPasteAndCtrlShiftVPasteThePictureOverTheSelectedShape()
        {
            RbnOfficeLink ribbon = Host.Start(Slide);
            Clipboard.SetImage(new Bitmap(16, 8));
            PowerPoint.Shapes shapes = Host.App.ActivePresentation.Slides[1].Shapes;

            // With nothing selected the paste adds nothing, and the slide still holds only its two
            // shapes.
            ribbon.btnFitPaste.PerformClick();
            Assert.Equal(2, shapes.Count);

            Host.Shape("Box").Select();
            ribbon.btnFitPaste.PerformClick();
            Host.Shape("Title").Select();
            // The key press is expected to return 1 and to paste over Title, just as Fit Paste did
            // over Box.
            Assert.Equal(1, Host.PressKey((int)Keys.V, 1 | 2));

            // Skip(2) passes over the two original shapes; each pasted picture takes the left,
            // top, width and height of the shape that was selected when it was pasted.
            PowerPoint.Shape[] pasted = shapes.Cast<PowerPoint.Shape>().Skip(2).ToArray();
            Assert.Equal(new[] { 50f, 60f, 120f, 90f }, new[] { pasted[0].Left, pasted[0].Top, pasted[0].Width, pasted[0].Height });
            Assert.Equal(new[] { 10f, 20f, 300f, 40f }, new[] { pasted[1].Left, pasted[1].Top, pasted[1].Width, pasted[1].Height });
        }

        [Fact]
        public void AltShiftVOpensTheAboutDialog()
        {
            Host.Start(Slide);
            Form about = null;
            // Queued before the key press, since the About dialog is modal; the callback keeps the
            // form so it can be inspected afterwards.
            Host.Answer(DialogResult.OK, f => about = f);
            Assert.Equal(1, Host.PressKey((int)Keys.V, 2 | 4));
            Assert.IsType<FrmAboutMe>(about);
            Assert.Contains("OfficeLink", about.Controls.Cast<Control>().Select(c => c.Text));
        }

        [Fact]
        public void WindowActivateShowsTheTabAndGroupsForTheView()
        {
            RbnOfficeLink ribbon = Host.Start(Slide);
            var tab = ribbon.Tabs[0];
            PowerPoint.DocumentWindow window = Host.App.ActiveWindow;

            window.ViewType = PowerPoint.PpViewType.ppViewSlide;
            Host.App.RaiseWindowActivate(window);
            // The tab's visibility comes first, then each group's: slide view shows the tab with
            // only its first and third groups, normal view shows all, and notes page view hides
            // the tab.
            Assert.Equal(new[] { true, false, true, false }, new[] { tab.Visible }.Concat(tab.Groups.Select(g => g.Visible)));

            window.ViewType = PowerPoint.PpViewType.ppViewNormal;
            Host.App.RaiseWindowActivate(window);
            Assert.Equal(new[] { true, true, true, true }, new[] { tab.Visible }.Concat(tab.Groups.Select(g => g.Visible)));

            window.ViewType = PowerPoint.PpViewType.ppViewNotesPage;
            Host.App.RaiseWindowActivate(window);
            Assert.False(tab.Visible);
        }
    }
}
