namespace SSDSAddIn
{
    partial class Ribbon : Microsoft.Office.Tools.Ribbon.RibbonBase
    {
        public Ribbon()
            : base(Globals.Factory.GetRibbonFactory())
        {
            InitializeComponent();
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SSDS = this.Factory.CreateRibbonTab();
            this.grpHardware = this.Factory.CreateRibbonGroup();
            this.btnCreateProject = this.Factory.CreateRibbonButton();
            this.grpSoftware = this.Factory.CreateRibbonGroup();
            this.btnCreateProjectSoftware = this.Factory.CreateRibbonButton();
            this.grpAbout = this.Factory.CreateRibbonGroup();
            this.btnAbout = this.Factory.CreateRibbonButton();
            this.SSDS.SuspendLayout();
            this.grpHardware.SuspendLayout();
            this.grpSoftware.SuspendLayout();
            this.grpAbout.SuspendLayout();
            this.SuspendLayout();
            // 
            // SSDS
            // 
            this.SSDS.Groups.Add(this.grpHardware);
            this.SSDS.Groups.Add(this.grpSoftware);
            this.SSDS.Groups.Add(this.grpAbout);
            this.SSDS.Label = "SSDS AddIn_16_2";
            this.SSDS.Name = "SSDS";
            // 
            // grpHardware
            // 
            this.grpHardware.Items.Add(this.btnCreateProject);
            this.grpHardware.Label = "Hardware SSDS";
            this.grpHardware.Name = "grpHardware";
            // 
            // btnCreateProject
            // 
            this.btnCreateProject.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge;
            this.btnCreateProject.Image = global::SSDSAddIn.Properties.Resources.TruePlanner_16_2;
            this.btnCreateProject.Label = "Create Project";
            this.btnCreateProject.Name = "btnCreateProject";
            this.btnCreateProject.ShowImage = true;
            this.btnCreateProject.Click += new Microsoft.Office.Tools.Ribbon.RibbonControlEventHandler(this.btnCreateProject_Click);
            // 
            // grpSoftware
            // 
            this.grpSoftware.Items.Add(this.btnCreateProjectSoftware);
            this.grpSoftware.Label = "Software SSDS";
            this.grpSoftware.Name = "grpSoftware";
            // 
            // btnCreateProjectSoftware
            // 
            this.btnCreateProjectSoftware.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge;
            this.btnCreateProjectSoftware.Image = global::SSDSAddIn.Properties.Resources.TruePlanner_16_2;
            this.btnCreateProjectSoftware.Label = "Create Project";
            this.btnCreateProjectSoftware.Name = "btnCreateProjectSoftware";
            this.btnCreateProjectSoftware.ShowImage = true;
            this.btnCreateProjectSoftware.Click += new Microsoft.Office.Tools.Ribbon.RibbonControlEventHandler(this.btnCreateProjectSoftware_Click);
            // 
            // grpAbout
            // 
            this.grpAbout.Items.Add(this.btnAbout);
            this.grpAbout.Label = "About";
            this.grpAbout.Name = "grpAbout";
            // 
            // btnAbout
            // 
            this.btnAbout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge;
            this.btnAbout.Image = global::SSDSAddIn.Properties.Resources.TruePlanner_16_2;
            this.btnAbout.Label = "About";
            this.btnAbout.Name = "btnAbout";
            this.btnAbout.ShowImage = true;
            this.btnAbout.Click += new Microsoft.Office.Tools.Ribbon.RibbonControlEventHandler(this.btnAbout_Click);
            // 
            // Ribbon
            // 
            this.Name = "Ribbon";
            this.RibbonType = "Microsoft.Excel.Workbook";
            this.Tabs.Add(this.SSDS);
            this.Load += new Microsoft.Office.Tools.Ribbon.RibbonUIEventHandler(this.DensRibbon_Load);
            this.SSDS.ResumeLayout(false);
            this.SSDS.PerformLayout();
            this.grpHardware.ResumeLayout(false);
            this.grpHardware.PerformLayout();
            this.grpSoftware.ResumeLayout(false);
            this.grpSoftware.PerformLayout();
            this.grpAbout.ResumeLayout(false);
            this.grpAbout.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.ComponentModel.IContainer components = null;
        internal Microsoft.Office.Tools.Ribbon.RibbonTab SSDS;
        internal Microsoft.Office.Tools.Ribbon.RibbonGroup grpHardware;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnCreateProject;
        internal Microsoft.Office.Tools.Ribbon.RibbonGroup grpSoftware;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnCreateProjectSoftware;
        internal Microsoft.Office.Tools.Ribbon.RibbonGroup grpAbout;
        internal Microsoft.Office.Tools.Ribbon.RibbonButton btnAbout;
    }
}
