// Stand-in for the PowerPoint program, for machines without it. It opens a presentation file, starts
// the OfficeLink add-in as PowerPoint does, carries out the user's actions given after the file, prints
// every open presentation and the ribbon's state, and keeps running while a window of the add-in is shown.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Office.Tools.Ribbon;
using OfficeLinkPPT;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

/// <summary>
/// Unlike PowerPoint, there is no user interface: the user's actions come from the command line in
/// order, a failing one is reported on standard error and the rest still run, and the process ends
/// once no form is shown.
/// </summary>
static class Program
{
    [DllImport("user32.dll")]
    static extern int PressKey(int vk, int modifiers);

    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length == 0)
        {
            Console.Error.WriteLine("usage: PowerPoint.exe PRESENTATION [ACTION ...]");
            return 2;
        }
        PowerPoint.Application app = new PowerPoint.Application();
        app.Presentations.Open(args[0]);

        OfficeRibbon[] ribbons = new ThisAddIn(app).CreateRibbonObjects();
        foreach (OfficeRibbon ribbon in ribbons) ribbon.RaiseLoad();
        // PowerPoint raises WindowActivate when a window gains focus; here it is raised by hand
        // once the ribbons have loaded, and again after each view change.
        app.RaiseWindowActivate(app.ActiveWindow);

        List<RibbonControl> controls = ribbons.SelectMany(r => r.Tabs).SelectMany(t => t.Groups).SelectMany(g => g.Items).ToList();
        foreach (string action in args.Skip(1))
        {
            try
            {
                Do(app, controls, action);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(action + ": " + e.Message);
            }
        }

        foreach (PowerPoint.Presentation p in app.Presentations)
            Console.WriteLine("<!-- " + p.Name + " -->\n" + p.ToXml());
        foreach (RibbonTab tab in ribbons.SelectMany(r => r.Tabs))
        {
            Console.WriteLine(tab.Name + " Visible=" + tab.Visible);
            foreach (RibbonGroup group in tab.Groups)
            {
                Console.WriteLine("  " + group.Name + " Visible=" + group.Visible);
                foreach (RibbonControl c in group.Items)
                    Console.WriteLine("    " + c.Name + " Visible=" + c.Visible
                        + (c is RibbonCheckBox ? " Checked=" + ((RibbonCheckBox)c).Checked : "")
                        + (c is RibbonEditBox ? " Text=" + ((RibbonEditBox)c).Text : ""));
            }
        }

        while (Application.OpenForms.Cast<Form>().Any(f => f.Visible))
        {
            Application.DoEvents();
            Thread.Sleep(50);
        }
        return 0;
    }

    static void Do(PowerPoint.Application app, List<RibbonControl> controls, string action)
    {
        string[] part = action.Split(new[] { ':' }, 2);
        switch (part.Length == 2 ? part[0] : "")
        {
            case "slide":
                app.ActivePresentation.Slides[int.Parse(part[1])].Select();
                return;
            case "select":
                app.ActiveWindow.View.Slide.Shapes.Item(part[1]).Select();
                return;
            case "view":
                string[] views = { "normal", "slide", "notes" };
                PowerPoint.PpViewType[] types = { PowerPoint.PpViewType.ppViewNormal, PowerPoint.PpViewType.ppViewSlide, PowerPoint.PpViewType.ppViewNotesPage };
                app.ActiveWindow.ViewType = types[Array.IndexOf(views, part[1])];
                app.RaiseWindowActivate(app.ActiveWindow);
                return;
            case "clip":
                Clipboard.SetImage(Image.FromFile(part[1]));
                return;
            case "key":
                string[] keys = part[1].Split('+');
                int modifiers = (keys.Contains("Ctrl") ? 1 : 0) | (keys.Contains("Shift") ? 2 : 0) | (keys.Contains("Alt") ? 4 : 0);
                PressKey((int)(Keys)Enum.Parse(typeof(Keys), keys.Last()), modifiers);
                return;
        }

        string[] assign = action.Split(new[] { '=' }, 2);
        RibbonControl control = controls.First(c => c.Name == assign[0]);
        if (control is RibbonEditBox && assign.Length == 2) ((RibbonEditBox)control).Text = assign[1];
        else if (control is RibbonCheckBox) ((RibbonCheckBox)control).Checked = !((RibbonCheckBox)control).Checked;
        else ((RibbonButton)control).PerformClick();
    }
}
