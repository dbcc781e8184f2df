namespace LicenseClientTool
{
    partial class LicenseClientTool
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LicenseClientTool));
            this.txtBoxHostIds = new System.Windows.Forms.TextBox();
            this.grpBoxLicenseType = new System.Windows.Forms.GroupBox();
            this.btnBrowse = new System.Windows.Forms.Button();
            this.lblLicensePath = new System.Windows.Forms.Label();
            this.txtBoxLicensePath = new System.Windows.Forms.TextBox();
            this.txtBoxPortNumber = new System.Windows.Forms.TextBox();
            this.lblPortNumber = new System.Windows.Forms.Label();
            this.txtBoxServerName = new System.Windows.Forms.TextBox();
            this.lblServerName = new System.Windows.Forms.Label();
            this.radioBtnServer = new System.Windows.Forms.RadioButton();
            this.radioBtnNodeLocked = new System.Windows.Forms.RadioButton();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOptions = new System.Windows.Forms.Button();
            this.btnDetails = new System.Windows.Forms.Button();
            this.btnBorrow = new System.Windows.Forms.Button();
            this.grpHostIds = new System.Windows.Forms.GroupBox();
            this.btnCopy = new System.Windows.Forms.Button();
            this.grpBoxLicenseType.SuspendLayout();
            this.grpHostIds.SuspendLayout();
            this.SuspendLayout();
            // 
            // txtBoxHostIds
            // 
            this.txtBoxHostIds.Font = new System.Drawing.Font("Courier New", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtBoxHostIds.Location = new System.Drawing.Point(6, 19);
            this.txtBoxHostIds.Multiline = true;
            this.txtBoxHostIds.Name = "txtBoxHostIds";
            this.txtBoxHostIds.ReadOnly = true;
            this.txtBoxHostIds.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtBoxHostIds.Size = new System.Drawing.Size(486, 246);
            this.txtBoxHostIds.TabIndex = 1;
            // 
            // grpBoxLicenseType
            // 
            this.grpBoxLicenseType.Controls.Add(this.btnBrowse);
            this.grpBoxLicenseType.Controls.Add(this.lblLicensePath);
            this.grpBoxLicenseType.Controls.Add(this.txtBoxLicensePath);
            this.grpBoxLicenseType.Controls.Add(this.txtBoxPortNumber);
            this.grpBoxLicenseType.Controls.Add(this.lblPortNumber);
            this.grpBoxLicenseType.Controls.Add(this.txtBoxServerName);
            this.grpBoxLicenseType.Controls.Add(this.lblServerName);
            this.grpBoxLicenseType.Controls.Add(this.radioBtnServer);
            this.grpBoxLicenseType.Controls.Add(this.radioBtnNodeLocked);
            this.grpBoxLicenseType.ForeColor = System.Drawing.SystemColors.MenuHighlight;
            this.grpBoxLicenseType.Location = new System.Drawing.Point(12, 332);
            this.grpBoxLicenseType.Name = "grpBoxLicenseType";
            this.grpBoxLicenseType.Size = new System.Drawing.Size(501, 169);
            this.grpBoxLicenseType.TabIndex = 4;
            this.grpBoxLicenseType.TabStop = false;
            this.grpBoxLicenseType.Text = "License Type";
            // 
            // btnBrowse
            // 
            this.btnBrowse.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnBrowse.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnBrowse.Location = new System.Drawing.Point(426, 48);
            this.btnBrowse.Name = "btnBrowse";
            this.btnBrowse.Size = new System.Drawing.Size(69, 23);
            this.btnBrowse.TabIndex = 11;
            this.btnBrowse.Text = "Import";
            this.btnBrowse.UseVisualStyleBackColor = true;
            this.btnBrowse.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // lblLicensePath
            // 
            this.lblLicensePath.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblLicensePath.Location = new System.Drawing.Point(19, 53);
            this.lblLicensePath.Name = "lblLicensePath";
            this.lblLicensePath.Size = new System.Drawing.Size(79, 13);
            this.lblLicensePath.TabIndex = 10;
            this.lblLicensePath.Text = "Original File";
            // 
            // txtBoxLicensePath
            // 
            this.txtBoxLicensePath.Location = new System.Drawing.Point(106, 50);
            this.txtBoxLicensePath.Name = "txtBoxLicensePath";
            this.txtBoxLicensePath.ReadOnly = true;
            this.txtBoxLicensePath.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal;
            this.txtBoxLicensePath.Size = new System.Drawing.Size(314, 20);
            this.txtBoxLicensePath.TabIndex = 9;
            // 
            // txtBoxPortNumber
            // 
            this.txtBoxPortNumber.Location = new System.Drawing.Point(106, 133);
            this.txtBoxPortNumber.Name = "txtBoxPortNumber";
            this.txtBoxPortNumber.Size = new System.Drawing.Size(389, 20);
            this.txtBoxPortNumber.TabIndex = 8;
            // 
            // lblPortNumber
            // 
            this.lblPortNumber.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblPortNumber.Location = new System.Drawing.Point(19, 136);
            this.lblPortNumber.Name = "lblPortNumber";
            this.lblPortNumber.Size = new System.Drawing.Size(79, 13);
            this.lblPortNumber.TabIndex = 7;
            this.lblPortNumber.Text = "Port Number";
            // 
            // txtBoxServerName
            // 
            this.txtBoxServerName.Location = new System.Drawing.Point(106, 107);
            this.txtBoxServerName.Name = "txtBoxServerName";
            this.txtBoxServerName.Size = new System.Drawing.Size(388, 20);
            this.txtBoxServerName.TabIndex = 6;
            // 
            // lblServerName
            // 
            this.lblServerName.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblServerName.Location = new System.Drawing.Point(19, 110);
            this.lblServerName.Name = "lblServerName";
            this.lblServerName.Size = new System.Drawing.Size(79, 13);
            this.lblServerName.TabIndex = 5;
            this.lblServerName.Text = "Server Name";
            // 
            // radioBtnServer
            // 
            this.radioBtnServer.AutoSize = true;
            this.radioBtnServer.ForeColor = System.Drawing.SystemColors.ControlText;
            this.radioBtnServer.Location = new System.Drawing.Point(6, 84);
            this.radioBtnServer.Name = "radioBtnServer";
            this.radioBtnServer.Size = new System.Drawing.Size(141, 17);
            this.radioBtnServer.TabIndex = 1;
            this.radioBtnServer.TabStop = true;
            this.radioBtnServer.Text = "My license is on a server";
            this.radioBtnServer.UseVisualStyleBackColor = true;
            this.radioBtnServer.CheckedChanged += new System.EventHandler(this.radioBtnServer_CheckedChanged);
            // 
            // radioBtnNodeLocked
            // 
            this.radioBtnNodeLocked.AutoSize = true;
            this.radioBtnNodeLocked.ForeColor = System.Drawing.SystemColors.ControlText;
            this.radioBtnNodeLocked.Location = new System.Drawing.Point(6, 27);
            this.radioBtnNodeLocked.Name = "radioBtnNodeLocked";
            this.radioBtnNodeLocked.Size = new System.Drawing.Size(162, 17);
            this.radioBtnNodeLocked.TabIndex = 0;
            this.radioBtnNodeLocked.TabStop = true;
            this.radioBtnNodeLocked.Text = "My license is on this machine";
            this.radioBtnNodeLocked.UseVisualStyleBackColor = true;
            this.radioBtnNodeLocked.CheckedChanged += new System.EventHandler(this.radioBtnNodeLocked_CheckedChanged);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(357, 507);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 5;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(438, 507);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 6;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOptions
            // 
            this.btnOptions.Location = new System.Drawing.Point(13, 507);
            this.btnOptions.Name = "btnOptions";
            this.btnOptions.Size = new System.Drawing.Size(75, 23);
            this.btnOptions.TabIndex = 9;
            this.btnOptions.Text = "Options";
            this.btnOptions.UseVisualStyleBackColor = true;
            this.btnOptions.Click += new System.EventHandler(this.btnOptions_Click);
            // 
            // btnDetails
            // 
            this.btnDetails.Location = new System.Drawing.Point(93, 507);
            this.btnDetails.Name = "btnDetails";
            this.btnDetails.Size = new System.Drawing.Size(93, 23);
            this.btnDetails.TabIndex = 10;
            this.btnDetails.Text = "Check License";
            this.btnDetails.UseVisualStyleBackColor = true;
            this.btnDetails.Click += new System.EventHandler(this.btnDetails_Click);
            // 
            // btnBorrow
            // 
            this.btnBorrow.Location = new System.Drawing.Point(191, 507);
            this.btnBorrow.Name = "btnBorrow";
            this.btnBorrow.Size = new System.Drawing.Size(75, 23);
            this.btnBorrow.TabIndex = 11;
            this.btnBorrow.Text = "Borrow";
            this.btnBorrow.UseVisualStyleBackColor = true;
            this.btnBorrow.Click += new System.EventHandler(this.btnBorrow_Click);
            // 
            // grpHostIds
            // 
            this.grpHostIds.Controls.Add(this.btnCopy);
            this.grpHostIds.Controls.Add(this.txtBoxHostIds);
            this.grpHostIds.ForeColor = System.Drawing.SystemColors.MenuHighlight;
            this.grpHostIds.Location = new System.Drawing.Point(13, 12);
            this.grpHostIds.Name = "grpHostIds";
            this.grpHostIds.Size = new System.Drawing.Size(501, 300);
            this.grpHostIds.TabIndex = 12;
            this.grpHostIds.TabStop = false;
            this.grpHostIds.Text = "Host Ids";
            // 
            // btnCopy
            // 
            this.btnCopy.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnCopy.Location = new System.Drawing.Point(417, 271);
            this.btnCopy.Name = "btnCopy";
            this.btnCopy.Size = new System.Drawing.Size(75, 23);
            this.btnCopy.TabIndex = 2;
            this.btnCopy.Text = "Copy";
            this.btnCopy.UseVisualStyleBackColor = true;
            this.btnCopy.Click += new System.EventHandler(this.btnCopy_Click);
            // 
            // LicenseClientTool
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(526, 537);
            this.Controls.Add(this.grpHostIds);
            this.Controls.Add(this.btnBorrow);
            this.Controls.Add(this.btnDetails);
            this.Controls.Add(this.btnOptions);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.grpBoxLicenseType);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "LicenseClientTool";
            this.Text = "TruePlanning License Tool";
            this.Load += new System.EventHandler(this.LicenseClientTool_Load);
            this.grpBoxLicenseType.ResumeLayout(false);
            this.grpBoxLicenseType.PerformLayout();
            this.grpHostIds.ResumeLayout(false);
            this.grpHostIds.PerformLayout();
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.TextBox txtBoxHostIds;
        private System.Windows.Forms.GroupBox grpBoxLicenseType;
        private System.Windows.Forms.Label lblLicensePath;
        private System.Windows.Forms.TextBox txtBoxLicensePath;
        private System.Windows.Forms.TextBox txtBoxPortNumber;
        private System.Windows.Forms.Label lblPortNumber;
        private System.Windows.Forms.TextBox txtBoxServerName;
        private System.Windows.Forms.Label lblServerName;
        private System.Windows.Forms.RadioButton radioBtnServer;
        private System.Windows.Forms.RadioButton radioBtnNodeLocked;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnBrowse;
        private System.Windows.Forms.Button btnOptions;
        private System.Windows.Forms.Button btnDetails;
        private System.Windows.Forms.Button btnBorrow;
        private System.Windows.Forms.GroupBox grpHostIds;
        private System.Windows.Forms.Button btnCopy;
    }
}
