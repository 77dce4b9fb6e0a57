namespace OfficeLinkPPT
{
    partial class RbnOfficeLink : Microsoft.Office.Tools.Ribbon.OfficeRibbon
    {
        /// <summary>
        /// 必要なデザイナ変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public RbnOfficeLink()
        {
            InitializeComponent();
        }

        /// <summary> 
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージ リソースを破棄する場合は true を、破棄しない場合は false を指定します。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region コンポーネント デザイナで生成されたコード

        /// <summary>
        /// デザイナ サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディタで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RbnOfficeLink));
            this.tab1 = new Microsoft.Office.Tools.Ribbon.RibbonTab();
            this.grpRun = new Microsoft.Office.Tools.Ribbon.RibbonGroup();
            this.chkView = new Microsoft.Office.Tools.Ribbon.RibbonCheckBox();
            this.chkNowSlide = new Microsoft.Office.Tools.Ribbon.RibbonCheckBox();
            this.chkCopy = new Microsoft.Office.Tools.Ribbon.RibbonCheckBox();
            this.btnRun = new Microsoft.Office.Tools.Ribbon.RibbonButton();
            this.grpClipBoard = new Microsoft.Office.Tools.Ribbon.RibbonGroup();
            this.btnFitPaste = new Microsoft.Office.Tools.Ribbon.RibbonButton();
            this.grpObject = new Microsoft.Office.Tools.Ribbon.RibbonGroup();
            this.btnSelect = new Microsoft.Office.Tools.Ribbon.RibbonButton();
            this.edtName = new Microsoft.Office.Tools.Ribbon.RibbonEditBox();
            this.btnUpdate = new Microsoft.Office.Tools.Ribbon.RibbonButton();
            this.tab1.SuspendLayout();
            this.grpRun.SuspendLayout();
            this.grpClipBoard.SuspendLayout();
            this.grpObject.SuspendLayout();
            this.SuspendLayout();
            // 
            // tab1
            // 
            this.tab1.Groups.Add(this.grpRun);
            this.tab1.Groups.Add(this.grpClipBoard);
            this.tab1.Groups.Add(this.grpObject);
            resources.ApplyResources(this.tab1, "tab1");
            this.tab1.Name = "tab1";
            // 
            // grpRun
            // 
            this.grpRun.Items.Add(this.chkView);
            this.grpRun.Items.Add(this.chkNowSlide);
            this.grpRun.Items.Add(this.chkCopy);
            this.grpRun.Items.Add(this.btnRun);
            resources.ApplyResources(this.grpRun, "grpRun");
            this.grpRun.Name = "grpRun";
            // 
            // chkView
            // 
            resources.ApplyResources(this.chkView, "chkView");
            this.chkView.Name = "chkView";
            // 
            // chkNowSlide
            // 
            resources.ApplyResources(this.chkNowSlide, "chkNowSlide");
            this.chkNowSlide.Name = "chkNowSlide";
            // 
            // chkCopy
            // 
            resources.ApplyResources(this.chkCopy, "chkCopy");
            this.chkCopy.Name = "chkCopy";
            // 
            // btnRun
            // 
            this.btnRun.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge;
            resources.ApplyResources(this.btnRun, "btnRun");
            this.btnRun.Name = "btnRun";
            this.btnRun.ShowImage = true;
            this.btnRun.Click += new System.EventHandler<Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs>(this.btnRun_Click);
            // 
            // grpClipBoard
            // 
            this.grpClipBoard.Items.Add(this.btnFitPaste);
            resources.ApplyResources(this.grpClipBoard, "grpClipBoard");
            this.grpClipBoard.Name = "grpClipBoard";
            // 
            // btnFitPaste
            // 
            this.btnFitPaste.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge;
            resources.ApplyResources(this.btnFitPaste, "btnFitPaste");
            this.btnFitPaste.Name = "btnFitPaste";
            this.btnFitPaste.ShowImage = true;
            this.btnFitPaste.Click += new System.EventHandler<Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs>(this.btnFitPaste_Click);
            // 
            // grpObject
            // 
            this.grpObject.Items.Add(this.btnSelect);
            this.grpObject.Items.Add(this.edtName);
            this.grpObject.Items.Add(this.btnUpdate);
            resources.ApplyResources(this.grpObject, "grpObject");
            this.grpObject.Name = "grpObject";
            // 
            // btnSelect
            // 
            resources.ApplyResources(this.btnSelect, "btnSelect");
            this.btnSelect.Name = "btnSelect";
            this.btnSelect.ShowImage = true;
            this.btnSelect.Click += new System.EventHandler<Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs>(this.btnSelect_Click);
            // 
            // edtName
            // 
            resources.ApplyResources(this.edtName, "edtName");
            this.edtName.Name = "edtName";
            // 
            // btnUpdate
            // 
            resources.ApplyResources(this.btnUpdate, "btnUpdate");
            this.btnUpdate.Name = "btnUpdate";
            this.btnUpdate.ShowImage = true;
            this.btnUpdate.Click += new System.EventHandler<Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs>(this.btnUpdate_Click);
            // 
            // RbnOfficeLink
            // 
            this.Name = "RbnOfficeLink";
            this.RibbonType = "Microsoft.PowerPoint.Presentation";
            this.Tabs.Add(this.tab1);
            this.Load += new System.EventHandler<Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs>(this.Ribbon1_Load);
            this.tab1.ResumeLayout(false);
            this.tab1.PerformLayout();
            this.grpRun.ResumeLayout(false);
            this.grpRun.PerformLayout();
            this.grpClipBoard.ResumeLayout(false);
            this.grpClipBoard.PerformLayout();
            this.grpObject.ResumeLayout(false);
            this.grpObject.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private Microsoft.Office.Tools.Ribbon.RibbonTab tab1;
        internal Microsoft.Office.Tools.Ribbon.RibbonGroup grpRun;
        internal Microsoft.Office.Tools.Ribbon.RibbonCheckBox chkView;
        internal Microsoft.Office.Tools.Ribbon.RibbonCheckBox chkNowSlide;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnRun;
        internal Microsoft.Office.Tools.Ribbon.RibbonGroup grpObject;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnSelect;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnUpdate;
        internal Microsoft.Office.Tools.Ribbon.RibbonEditBox edtName;
        internal Microsoft.Office.Tools.Ribbon.RibbonCheckBox chkCopy;
        internal Microsoft.Office.Tools.Ribbon.RibbonGroup grpClipBoard;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnFitPaste;
    }
}
