/*
 * Adds PowerPoint ribbon actions and shortcut keys: on load it hooks window activation, which
 * shows or hides the tab's groups by view, and a global key hook. Two handlers read or rename the
 * single selected shape through edtName, and a third passes that shape to MyPowerPoint.SetObject.
 * btnRun finds slide comments that begin with an //OFFICELINK header and feeds each to one shared
 * OLyacc, parsing and then executing it. OLyacc is closed per comment with yyclose and once per
 * run with yyclose_office.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using OfficeLinkVB;

namespace OfficeLinkPPT
{
    public partial class RbnOfficeLink
    {
        //キーの入力状態をチェックするためのAPI関数を宣言する
        [DllImport("user32.dll")]
        static extern short GetKeyState(int nVirtKey);

        /// <summary>
        /// Kept in a field so the hook object stays referenced after Ribbon1_Load returns and its
        /// KeyDown handler keeps firing.
        /// </summary>
        private KeyboardHook keyHook;

        /// <summary>
        /// Runs once when the ribbon loads; until a window is activated, the tab keeps the
        /// visibility set in the designer.
        /// </summary>
        private void Ribbon1_Load(object sender, Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs e)
        {
            Globals.ThisAddIn.Application.WindowActivate += new PowerPoint.EApplication_WindowActivateEventHandler(PPT_WindowActivate);
            keyHook = new KeyboardHook();
            keyHook.KeyDown += new KeyEventHandler(keyHook_KeyDown);
        }

        //======= Event 処理 ========================================
        private void keyHook_KeyDown(object sender, KeyEventArgs e)
        {
            // Any key other than V with Ctrl+Shift returns here, so the Alt+Shift check below is
            // not reached for that key.
            if (e.Control && e.Shift)
            {      //Ctrl＋Shift＋V　ペースト
                switch(e.KeyCode)
                {
                    case Keys.V:
                        // Null sender and args are enough because btnFitPaste_Click reads neither.
                        btnFitPaste_Click(null,null);
                        break;
                    default:
                        return;
                }
                // Set only after a shortcut was acted on; other keys leave Handled unchanged.
                e.Handled = true;
            }
            // The dialog shortcut works only while tab1 is visible, which depends on the view
            // chosen in PPT_WindowActivate; ShowDialog blocks until the form is closed.
            if (e.Alt && e.Shift && tab1.Visible)
            {      //Atl＋Shift＋V　　サブWindow表示
                switch (e.KeyCode)
                {
                    case Keys.V:
                        FrmAboutMe SubForm;
                        SubForm = new FrmAboutMe();
                        SubForm.ShowDialog();
                        break;
                    default:
                        return;
                }
                e.Handled = true;
            }
        }

        /// <summary>
        /// Group indexes follow the designer's Add order: 0 is grpRun, 1 is grpClipBoard, 2 is
        /// grpObject. Normal view shows all three only when pane 2 holds the slide; slide view
        /// shows only the clipboard group; any other view hides the tab.
        /// </summary>
        private void PPT_WindowActivate(PowerPoint.Presentation Pres, PowerPoint.DocumentWindow Wn)
        {
            switch (Wn.ViewType)
            {
                case PowerPoint.PpViewType.ppViewNormal:
                    if (Wn.Panes[2].ViewType == PowerPoint.PpViewType.ppViewSlide)
                    {
                        tab1.Groups[0].Visible = true;
                        tab1.Groups[1].Visible = true;
                        tab1.Groups[2].Visible = true;
                        tab1.Visible = true;  
                    }
                    else
                    {
                        tab1.Visible = false;
                    }
                    break;
                case PowerPoint.PpViewType.ppViewSlide:
                    tab1.Groups[0].Visible = false;
                    tab1.Groups[1].Visible = true;
                    tab1.Groups[2].Visible = false;
                    tab1.Visible = true;
                    break;
                default:
                    tab1.Visible = false;
                    break;
            }
        }

        //==================================================================
        private void btnSelect_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {
            PowerPoint.Application PPT = Globals.ThisAddIn.Application;
            PowerPoint.Selection select = PPT.ActiveWindow.Selection;
            // Cleared first, so every early return below leaves the box empty.
            edtName.Text = "";
            // These guards let through only a selection of exactly one shape, so ShapeRange[1], a
            // 1-based index, is that shape.
            if (select == null) return;
            if (select.Type == PowerPoint.PpSelectionType.ppSelectionNone) return;
            if (select.Type == PowerPoint.PpSelectionType.ppSelectionSlides) return;
            if (select.ShapeRange == null) return;
            if (select.ShapeRange.Count > 1) return;

            // Every shape on every slide is compared with the selected one; there is no break, so
            // the scan always runs to the end and the box stays empty if nothing matches.
            foreach (PowerPoint.Slide sld in PPT.ActivePresentation.Slides)
            {
                foreach (PowerPoint.Shape i in sld.Shapes)
                {
                    if (i == select.ShapeRange[1])
                    {
                        edtName.Text = i.Name;
                    }
                }
            }

        }

        private void btnUpdate_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {
            PowerPoint.Application PPT = Globals.ThisAddIn.Application;
            PowerPoint.Selection select = PPT.ActiveWindow.Selection;
            if (select == null) return;
            if (select.Type == PowerPoint.PpSelectionType.ppSelectionNone) return;
            if (select.Type == PowerPoint.PpSelectionType.ppSelectionSlides) return;
            if (select.ShapeRange == null) return;
            if (select.ShapeRange.Count > 1) return;

            // Same single-shape guard as btnSelect_Click; the new name is edtName's text with
            // surrounding spaces trimmed.
            PowerPoint.Shape shp = select.ShapeRange[1];
            string oldName = shp.Name;
            try
            {
                shp.Name = edtName.Text.Trim();
            }
            catch (Exception)
            {
                // If PowerPoint throws on the new name, the name read before the change is written
                // back.
                shp.Name = oldName;
            }
        }
        
        /// <summary>
        /// Nothing runs unless the user answers Yes; the debug window is opened before any slide is
        /// processed.
        /// </summary>
        private void btnRun_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {
            MyPowerPoint myPPT = new MyPowerPoint(Globals.ThisAddIn.Application);
            MyCSLib myCSLib = new MyCSLib();

            if (MessageBox.Show("OfficeLink を実行しますか?", "OfficeLink", MessageBoxButtons.YesNo) == DialogResult.Yes)
            {
                OLyacc yacc = new OLyacc();

                myCSLib.Debug.OpenWindow();
                myCSLib.Debug.WriteLine("=== START ===");

                myPPT.SetViewType(PowerPoint.PpViewType.ppViewNormal);
                if (this.chkCopy.Checked)
                {      //複製を行う場合
                    // When copying is requested, a null result from SetupNewPresentation stops the
                    // run before any slide is parsed.
                    if (myPPT.SetupNewPresentation() == null)
                    {
                        return;
                    }
                }
                if (this.chkNowSlide.Checked)
                {      //選択したスライドのみの場合 
                    // Only the slide shown in the active window is processed, with chkView passed
                    // on as the execute flag.
                    PowerPoint.Slide slide = (PowerPoint.Slide)myPPT.PPT.ActiveWindow.View.Slide;
                    parse_and_execute_one_slide(slide, yacc, this.chkView.Checked);
                }
                else
                {      //全体に対して実行する場合
                    parse_and_execute(myPPT, yacc, this.chkView.Checked);
                }
                myCSLib.Debug.WriteLine("=== END ===\n");
                // yyclose_office is called once per completed run, after every comment has already
                // had its own yyclose.
                yacc.yyclose_office();
            }
        }

        /// <summary>
        /// Also reached from Ctrl+Shift+V; PowerPoint acts only when exactly one shape is selected.
        /// </summary>
        private void btnFitPaste_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {
            MyPowerPoint myPPT = new MyPowerPoint(Globals.ThisAddIn.Application);

            PowerPoint.Selection select = myPPT.PPT.ActiveWindow.Selection;
            if (select == null) return;
            if (select.Type == PowerPoint.PpSelectionType.ppSelectionNone) return;
            if (select.Type == PowerPoint.PpSelectionType.ppSelectionSlides) return;
            if (select.ShapeRange == null) return;
            if (select.ShapeRange.Count > 1) return;
            myPPT.SetObject();
        }
        //========== parse_and_execute ==========
        void parse_and_execute(MyPowerPoint ppt, OLyacc yacc, bool vflg)
        {
            foreach (PowerPoint.Slide slide in ppt.PPT.ActivePresentation.Slides)
            {
                // Selecting each slide and calling DoEvents lets PowerPoint handle pending window
                // messages, so the slide being processed is shown before its comments run.
                slide.Select();
                Application.DoEvents();
                parse_and_execute_one_slide(slide, yacc, vflg);
            }
        }

        /// <summary>
        /// Logs the slide index, then handles each comment on the slide in order with the same
        /// OLyacc instance.
        /// </summary>
        void parse_and_execute_one_slide(PowerPoint.Slide slide, OLyacc yacc, bool vflg)
        {
            MyCSLib myCSLib = new MyCSLib();
            MyVBLib myVBLib = new MyVBLib();

            string msg = "Slide:" + slide.SlideIndex.ToString();
            myCSLib.Debug.WriteLine(msg);

            foreach (PowerPoint.Comment comment in slide.Comments)
            {
                System.IO.StringReader sr = myVBLib.OpenText(comment.Text);
                // Only comments whose first line is //OFFICELINK, in any case, are run as scripts.
                // The reader is then positioned after that line, so the parser sees only the
                // script body. An empty comment gives a null first line and is passed over.
                if ((sr.ReadLine() ?? "").ToUpper() == "//OFFICELINK")
                { //先頭が //OFFICELINK ですか
                      msg = "Comment:" + comment.Author + "(" +
                          comment.AuthorIndex.ToString() + ")";
                    myCSLib.Debug.WriteLine(msg);

                    // The reader already sits past the header line, so only the script body goes
                    // to the parser.
                    yacc.yyopentext(sr);
                    myCSLib.Debug.WriteLine("Parse phase");
                    // Execution runs only when yyparse returns 0; vflg is the chkView setting
                    // chosen in btnRun_Click.
                    if (yacc.yyparse() == 0)
                    {
                        /* 引き続き実行 */
                        myCSLib.Debug.WriteLine("Execute phase");
                        yacc.yyexecute(vflg);
                    }
                    // Called for every OfficeLink comment, whether parsing succeeded or not,
                    // before the next comment is opened.
                    yacc.yyclose();
                }
            }
        }

    }
}
