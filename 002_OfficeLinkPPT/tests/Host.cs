/*
 * Lets tests drive the add-in without a real Office session. Start writes a presentation to a temp
 * file, builds ThisAddIn and its ribbon, and raises the events the host would. Answer queues
 * replies to modal dialogs on timers, because a click that opens one does not return until it
 * closes; queued and answered make the replies go out one at a time, in the order they were
 * queued. Debug reads the single shared debug window.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows.Forms;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace OfficeLinkPPT.Tests
{
    /// <summary>Starts the add-in the way the host program does, and answers its dialogs.</summary>
    static class Host
    {
        [DllImport("user32.dll")]
        public static extern int PressKey(int vk, int modifiers);

        public static PowerPoint.Application App;

        /// <summary>
        /// The test workbook: Sheet1 has A1 7, B3 '1,234', C1 'B3' and a shape 'Chart 1', and sheet
        /// Second has A1 'two'; the tests rely on these values.
        /// </summary>
        public static readonly string Book = WriteFile("<Workbook><Worksheet Name='Sheet1'><Cell Address='A1'>7</Cell>"
            + "<Cell Address='B3'>1,234</Cell><Cell Address='C1'>B3</Cell><Shape Name='Chart 1'/></Worksheet>"
            + "<Worksheet Name='Second'><Cell Address='A1'>two</Cell></Worksheet></Workbook>");

        static int queued, answered;
        static readonly List<Form> done = new List<Form>();

        /// <summary>Opens a presentation of the given slides and starts the add-in on it.</summary>
        public static RbnOfficeLink Start(string slides)
        {
            App = new PowerPoint.Application();
            App.Presentations.Open(WriteFile("<Presentation>" + slides + "</Presentation>"));
            RbnOfficeLink ribbon = (RbnOfficeLink)new ThisAddIn(App).CreateRibbonObjects()[0];
            ribbon.RaiseLoad();
            App.RaiseWindowActivate(App.ActiveWindow);
            // Timers still queued by an earlier test now find their turn below answered and stop
            // on their next tick.
            answered = queued;
            if (DebugWindow != null)
            {
                // The debug window outlives a run, since a user's close only hides it, so it is
                // emptied and hidden to give each test a clean start.
                DebugWindow.Controls[0].Text = "";
                DebugWindow.Hide();
            }
            return ribbon;
        }

        /// <summary>A slide comment holding a script, marked with //OFFICELINK.</summary>
        public static string Script(string script)
        {
            return "<Comment Author='Taro' AuthorIndex='1'>" + SecurityElement.Escape("//OFFICELINK\n" + script) + "</Comment>";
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

        public static string Text(string name, int slide = 1)
        {
            return Shape(name, slide).TextFrame.TextRange.Text;
        }

        public static FrmMessage DebugWindow
        {
            get { return Application.OpenForms.OfType<FrmMessage>().SingleOrDefault(); }
        }

        /// <summary>What the debug window shows.</summary>
        public static string Debug
        {
            get { return DebugWindow.Controls[0].Text; }
        }

        /// <summary>Answers the next modal dialog that no earlier call answers, after handing it to seen.</summary>
        public static void Answer(DialogResult answer, Action<Form> seen = null)
        {
            int turn = queued++;
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // Takes the last open modal form not yet answered; done keeps a form that is still
                // closing from being answered twice.
                Form modal = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && !done.Contains(f));
                if (turn < answered) timer.Stop();
                // Waits until every earlier Answer has been used and a modal form is open; the
                // callback sees the form before setting DialogResult closes it.
                if (turn != answered || modal == null) return;
                timer.Stop();
                done.Add(modal);
                answered++;
                if (seen != null) seen(modal);
                modal.DialogResult = answer;
            };
            timer.Start();
        }

        /// <summary>Clicks Run, answers Yes to its question, and gives what the debug window shows.</summary>
        public static string Run(RbnOfficeLink ribbon)
        {
            // Queued before the click, because the click does not return until its question is
            // answered.
            Answer(DialogResult.Yes);
            ribbon.btnRun.PerformClick();
            return Debug;
        }
    }
}
