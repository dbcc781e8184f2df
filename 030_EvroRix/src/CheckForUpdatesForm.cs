/*
 * Shows an update-check panel in a window: a CheckForUpdatesControl built from the application's
 * description and build number fills the top row of a one-column table, with an OK button in the
 * bottom row. OK goes through Close, so it reaches the same FormClosing handler as the title-bar
 * close.
 */
namespace EvroRix
{
    using ComponentFactory.Krypton.Toolkit;
    using GalvaNo;
    using System;
    using System.Windows.Forms;

    public class CheckForUpdatesForm : KryptonForm
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelCheckForUpdates;
        private System.Windows.Forms.Button buttonOK;

        public CheckForUpdatesForm()
        {
            InitializeComponent();
            // Must follow InitializeComponent, since Initialize adds into the table panel that
            // call creates.
            Initialize();
        }

        private void Initialize()
        {
            CheckForUpdatesControl checkForUpdatesControl = new CheckForUpdatesControl(ApplicationSpace.ApplicationInfo.Description,ApplicationSpace.ApplicationInfo.BuildNumber);
            checkForUpdatesControl.Dock = DockStyle.Fill;
            // Row 0 is the percent-sized row that takes all spare height; row 1 is auto-sized and
            // holds the OK button.
            tableLayoutPanelCheckForUpdates.Controls.Add(checkForUpdatesControl, 0, 0);
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// A user close is cancelled and the form hidden, so the same instance and its hosted control
        /// can be shown again.
        /// </summary>
        private void CheckForUpdatesForm_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                this.Hide();
                e.Cancel = true;
            }
        }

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CheckForUpdatesForm));
            this.tableLayoutPanelCheckForUpdates = new System.Windows.Forms.TableLayoutPanel();
            this.buttonOK = new System.Windows.Forms.Button();
            this.tableLayoutPanelCheckForUpdates.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanelCheckForUpdates
            // 
            this.tableLayoutPanelCheckForUpdates.BackColor = System.Drawing.Color.FromArgb(187, 206, 230);
            this.tableLayoutPanelCheckForUpdates.ColumnCount = 1;
            this.tableLayoutPanelCheckForUpdates.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelCheckForUpdates.Controls.Add(this.buttonOK, 0, 1);
            this.tableLayoutPanelCheckForUpdates.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelCheckForUpdates.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelCheckForUpdates.Name = "tableLayoutPanelCheckForUpdates";
            this.tableLayoutPanelCheckForUpdates.RowCount = 2;
            this.tableLayoutPanelCheckForUpdates.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelCheckForUpdates.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelCheckForUpdates.Size = new System.Drawing.Size(575, 257);
            this.tableLayoutPanelCheckForUpdates.TabIndex = 0;
            // 
            // buttonOK
            // 
            this.buttonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonOK.BackColor = System.Drawing.Color.FromArgb(213, 227, 242);
            this.buttonOK.Location = new System.Drawing.Point(497, 231);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 23);
            this.buttonOK.TabIndex = 0;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = false;
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // CheckForUpdatesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(575, 257);
            this.Controls.Add(this.tableLayoutPanelCheckForUpdates);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "CheckForUpdatesForm";
            this.Text = "Check For Updates";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.CheckForUpdatesForm_FormClosing);
            this.tableLayoutPanelCheckForUpdates.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
