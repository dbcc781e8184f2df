using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using ComponentFactory.Krypton.Toolkit;

namespace EvroRix
{
    /// <summary>
    /// Options dialog that edits ApplicationSpace.ApplicationOptions in a property grid, then saves
    /// and applies them when it closes.
    /// </summary>
    public class OptionsForm : KryptonForm
    {
        public OptionsForm()
        {
            InitializeComponent();

            // Set default values
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            // The grid writes each edit straight into the shared options object, so edits land
            // there before CloseLogic saves and applies them.
            propertyGridKB.SelectedObject = ApplicationSpace.ApplicationOptions;
            // Load current window position and size

            ApplicationSpace.ApplicationOptions.LoadCurrentWindowPositionAndSize(this);
        }

        public PropertyGrid PropertyGrid
        {
            get { return propertyGridKB; }
        }

        private void OptionsForm_Load(object sender, EventArgs e)
        {

        }

        private void OptionsForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            CloseLogic();
        }

        private void OptionsForm_FormClosed(object sender, FormClosedEventArgs e)
        {

        }

        /// <summary>
        /// Hides Form.ShowDialog. The dialog opens only when the EvroRix owner hosts it; for
        /// any other owner the call does nothing.
        /// </summary>
        public new void ShowDialog()
        {
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                base.ShowDialog();
            }
        }

        /// <summary>
        /// Under the EvroRix owner, base.Close raises FormClosing, which runs CloseLogic. For
        /// other owners CloseLogic runs directly and the window stays open.
        /// </summary>
        public new void Close()
        {
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                base.Close();
            }
            else
            {
                CloseLogic();
            }
        }

        /// <summary>
        /// Runs from FormClosing and from Close for other owners, so it runs once per close either
        /// way.
        /// </summary>
        private void CloseLogic()
        {
            // Save current window position and size into Application options
            ApplicationSpace.ApplicationOptions.SaveCurrentWindowPositionAndSize(this);

            ApplicationSpace.ApplicationOptions.SaveVisibleOptions();

            // Apply visible options into application
            ApplicationSpace.ApplicationOptions.ApplyChanges();
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OptionsForm));
            this.propertyGridKB = new System.Windows.Forms.PropertyGrid();
            this.SuspendLayout();

            this.Controls.Add(this.propertyGridKB);
            this.Size = new System.Drawing.Size(490, 368);
            // 
            // propertyGridKB
            // 
            this.propertyGridKB.CategoryForeColor = System.Drawing.SystemColors.InactiveCaptionText;
            this.propertyGridKB.Dock = System.Windows.Forms.DockStyle.Fill;
            this.propertyGridKB.Location = new System.Drawing.Point(0, 0);
            this.propertyGridKB.Name = "propertyGridKB";
            this.propertyGridKB.Size = new System.Drawing.Size(490, 368);
            this.propertyGridKB.TabIndex = 0;
            // 
            // OptionsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(490, 368);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "OptionsForm";
            this.Text = "Options";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OptionsForm_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.OptionsForm_FormClosed);
            this.Load += new System.EventHandler(this.OptionsForm_Load);
            this.ResumeLayout(false);

        }

        #endregion

        private IContainer components;
        private PropertyGrid propertyGridKB;
    }
}
