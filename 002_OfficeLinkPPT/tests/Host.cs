using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using OfficeLinkPPT;
using Xunit;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;


namespace OfficeLinkPPT.Tests
{
    /// <summary>Starts the add-in the way the host program does, and answers its dialogs.</summary>
    static class Host
    {
        [DllImport("user32.dll")]
        public static extern int PressKey(int vk, int modifiers);

        public static PowerPoint.Application App;

        /// <summary>Opens a presentation of the given slides' XML and starts the add-in on it.</summary>
        public static RbnOfficeLink Start(string slides)
        {
            App = new PowerPoint.Application();
            App.Presentations.Open(WriteFile("<Presentation>" + slides + "</Presentation>"));
            RbnOfficeLink ribbon = (RbnOfficeLink)new ThisAddIn(App).CreateRibbonObjects()[0];
            ribbon.RaiseLoad();
            App.RaiseWindowActivate(App.ActiveWindow);
            if (Debug != null) Debug.Controls[0].Text = "";
            return ribbon;
        }

        public static string WriteFile(string xml)
        {
            string path = Path.GetTempFileName();
            File.WriteAllText(path, xml);
            return path;
        }

        public static PowerPoint.Shape Shape(string name, int slide = 1)
        {
            return App.ActivePresentation.Slides[slide].Shapes.Item(name);
        }

        public static FrmMessage Debug
        {
            get { return Application.OpenForms.OfType<FrmMessage>().SingleOrDefault(); }
        }

        /// <summary>Answers the next modal dialog, after handing it to seen.</summary>
        public static void Answer(DialogResult answer, Action<Form> seen = null)
        {
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                Form modal = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
                if (modal == null) return;
                timer.Stop();
                if (seen != null) seen(modal);
                modal.DialogResult = answer;
            };
            timer.Start();
        }

        /// <summary>Clicks Run and answers Yes to its question.</summary>
        public static string Run(RbnOfficeLink ribbon)
        {
            Answer(DialogResult.Yes);
            ribbon.btnRun.PerformClick();
            return Debug.Controls[0].Text;
        }
    }
}
