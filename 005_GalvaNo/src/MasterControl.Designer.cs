namespace GalvaNo
{
    partial class MasterControl
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.panelMasterControl = new System.Windows.Forms.Panel();
            this.SuspendLayout();
            // 
            // panelMasterControl
            // 
            this.panelMasterControl.BackColor = System.Drawing.Color.White;
            this.panelMasterControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelMasterControl.Location = new System.Drawing.Point(0, 0);
            this.panelMasterControl.Name = "panelMasterControl";
            this.panelMasterControl.Size = new System.Drawing.Size(831, 597);
            this.panelMasterControl.TabIndex = 0;
            // 
            // MasterControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panelMasterControl);
            this.Name = "MasterControl";
            this.Size = new System.Drawing.Size(831, 597);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.MasterControl_Paint);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Panel panelMasterControl;
    }
}
