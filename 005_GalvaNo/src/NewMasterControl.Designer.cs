namespace GalvaNo
{
    partial class NewMasterControl
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.panelNewMasterControl = new System.Windows.Forms.Panel();
            this.tableLayoutPanelNewMaster = new System.Windows.Forms.TableLayoutPanel();
            this.labelNew = new System.Windows.Forms.Label();
            this.tableLayoutPanelNewMaster.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelNewMasterControl
            // 
            this.panelNewMasterControl.BackColor = System.Drawing.SystemColors.Window;
            this.panelNewMasterControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelNewMasterControl.Location = new System.Drawing.Point(3, 103);
            this.panelNewMasterControl.Name = "panelNewMasterControl";
            this.panelNewMasterControl.Size = new System.Drawing.Size(781, 499);
            this.panelNewMasterControl.TabIndex = 0;
            // 
            // tableLayoutPanelNewMaster
            // 
            this.tableLayoutPanelNewMaster.BackColor = System.Drawing.Color.White;
            this.tableLayoutPanelNewMaster.ColumnCount = 1;
            this.tableLayoutPanelNewMaster.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelNewMaster.Controls.Add(this.labelNew, 0, 0);
            this.tableLayoutPanelNewMaster.Controls.Add(this.panelNewMasterControl, 0, 1);
            this.tableLayoutPanelNewMaster.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelNewMaster.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelNewMaster.Name = "tableLayoutPanelNewMaster";
            this.tableLayoutPanelNewMaster.RowCount = 2;
            this.tableLayoutPanelNewMaster.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 100F));
            this.tableLayoutPanelNewMaster.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelNewMaster.Size = new System.Drawing.Size(787, 605);
            this.tableLayoutPanelNewMaster.TabIndex = 1;
            // 
            // labelNew
            // 
            this.labelNew.AutoSize = true;
            this.labelNew.Font = new System.Drawing.Font("Microsoft MHei", 27.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelNew.Location = new System.Drawing.Point(3, 15);
            this.labelNew.Margin = new System.Windows.Forms.Padding(3, 15, 3, 0);
            this.labelNew.Name = "labelNew";
            this.labelNew.Size = new System.Drawing.Size(94, 49);
            this.labelNew.TabIndex = 2;
            this.labelNew.Text = "New";
            // 
            // NewMasterControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanelNewMaster);
            this.Name = "NewMasterControl";
            this.Size = new System.Drawing.Size(787, 605);
            this.tableLayoutPanelNewMaster.ResumeLayout(false);
            this.tableLayoutPanelNewMaster.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Panel panelNewMasterControl;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelNewMaster;
        private System.Windows.Forms.Label labelNew;
    }
}
