namespace LicenseClientTool
{
    partial class LicenseOptions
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

        private void InitializeComponent()
        {
            this.checkBoxUseLegacy = new System.Windows.Forms.CheckBox();
            this.checkBoxAllowServer = new System.Windows.Forms.CheckBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // checkBoxUseLegacy
            // 
            this.checkBoxUseLegacy.Location = new System.Drawing.Point(12, 12);
            this.checkBoxUseLegacy.Name = "checkBoxUseLegacy";
            this.checkBoxUseLegacy.Size = new System.Drawing.Size(300, 20);
            this.checkBoxUseLegacy.TabIndex = 0;
            this.checkBoxUseLegacy.Text = "Use legacy licensing";
            // 
            // checkBoxAllowServer
            // 
            this.checkBoxAllowServer.Location = new System.Drawing.Point(12, 38);
            this.checkBoxAllowServer.Name = "checkBoxAllowServer";
            this.checkBoxAllowServer.Size = new System.Drawing.Size(300, 20);
            this.checkBoxAllowServer.TabIndex = 1;
            this.checkBoxAllowServer.Text = "Allow server licenses";
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(156, 70);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 2;
            this.btnOK.Text = "OK";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(237, 70);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "Cancel";
            // 
            // LicenseOptions
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(324, 105);
            this.Controls.Add(this.checkBoxUseLegacy);
            this.Controls.Add(this.checkBoxAllowServer);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "LicenseOptions";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "License Options";
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.CheckBox checkBoxUseLegacy;
        private System.Windows.Forms.CheckBox checkBoxAllowServer;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
    }
}
