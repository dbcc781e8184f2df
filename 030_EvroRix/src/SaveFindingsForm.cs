/*
 * Dialog that lets the user move columns of the workspace data table between an available list and
 * a group-by list, and pick a minimum observation count. OK passes the group-by columns, in the
 * order they were added, together with that minimum to the workspace's findings engine. Which list
 * was selected last decides whether Add or Remove is enabled, and OK needs at least one group-by
 * column. Every control is disabled when the workspace has no data rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// Save form for Findings.
    /// </summary>
    public class SaveFindingsForm : ComponentFactory.Krypton.Toolkit.KryptonForm
    {
        /// <summary>
        /// True when the available list was selected last and false when the group-by list was.
        /// EnableDisableControls enables Add or Remove from it, and it starts false, so Remove
        /// starts enabled and Add disabled.
        /// </summary>
        private bool _columnSelected;
        /// <summary>
        /// Full column list captured by SetDefaultValues. Remove rebuilds the available list from
        /// it.
        /// </summary>
        private List<string> _allColumns;

        private System.ComponentModel.IContainer components = null;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonCancel;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonOK;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonAdd;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonRemove;
        private ComponentFactory.Krypton.Toolkit.KryptonListBox kryptonListBoxColumns;
        private ComponentFactory.Krypton.Toolkit.KryptonListBox kryptonListBoxGroupByColumns;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelColumns;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelGroupBy;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelFindingObservationMin;
        private ComponentFactory.Krypton.Toolkit.KryptonNumericUpDown kryptonNumericUpDownFindingObsMin;

        /// <summary>
        /// Initializes a new instance of the SaveFindingsForm class.
        /// </summary>
        public SaveFindingsForm()
        {
            InitializeComponent();
            SetDefaultValues();
        }

        /// <summary>
        /// Shows the modal form.
        /// </summary>
        public new void ShowDialog()
        {
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                base.ShowDialog();
            }
        }

        /// <summary>
        /// method to set default values.
        /// </summary>
        public void SetDefaultValues()
        {
            // Shrinking the range to 1..1 resets the value to 1 before the real maximum is applied
            // below.
            kryptonNumericUpDownFindingObsMin.Value = 1;
            kryptonNumericUpDownFindingObsMin.Minimum = 1;
            kryptonNumericUpDownFindingObsMin.Maximum = 1;

            kryptonListBoxColumns.Items.Clear();
            kryptonListBoxGroupByColumns.Items.Clear();
            // Runs after both lists are cleared, so with data present OK starts disabled until a
            // group-by column is added.
            EnableDisableControls();

            if (ApplicationSpace.Workspace == null || ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                return;
            }
            _allColumns = GlobalDefinitions.GetColumnListBasedOnViewOption(ApplicationSpace.Workspace.DataGridDataTable, GlobalDefinitions.DataGridViewOption.All);
            kryptonListBoxColumns.Items.AddRange(_allColumns.ToArray());
            // The minimum observation count cannot exceed the number of data rows.
            kryptonNumericUpDownFindingObsMin.Maximum = ApplicationSpace.Workspace.DataGridDataTable.Rows.Count;
        }

        /// <summary>
        /// Responds to the OK button click.
        /// </summary>
        public void kryptonButtonOK_Click(object sender, EventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;
            var selectedGroupByColumns = new List<string>();

            // Items are read in list order, which is the order in which Add appended them.
            foreach (var item in kryptonListBoxGroupByColumns.Items)
            {
                selectedGroupByColumns.Add(item.ToString());
            }

            ApplicationSpace.Workspace.CreateFindingsEngine.GenerateFindings(
                ApplicationSpace.Workspace.DataGridDataTable, ApplicationSpace.Workspace.TreeViewFilterConditions,
                null, selectedGroupByColumns, (int)kryptonNumericUpDownFindingObsMin.Value);

            this.Close();
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Responds to the cancel button click.
        /// </summary>
        public void kryptonButtonCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// method to enable or disable controls.
        /// </summary>
        private void EnableDisableControls()
        {
            if (ApplicationSpace.Workspace == null || ApplicationSpace.Workspace.DataGridDataTable == null ||
                 ApplicationSpace.Workspace.DataGridDataTable.Rows.Count == 0)
            {
                kryptonButtonOK.Enabled = false;
                kryptonButtonAdd.Enabled = false;
                kryptonButtonRemove.Enabled = false;
                kryptonNumericUpDownFindingObsMin.Enabled = false;
                return;
            }

            if (kryptonListBoxGroupByColumns.Items.Count > 0)
            {
                kryptonButtonOK.Enabled = true;
            }
            else
            {
                kryptonButtonOK.Enabled = false;
            }

            kryptonButtonAdd.Enabled = _columnSelected;
            kryptonButtonRemove.Enabled = !_columnSelected;
            kryptonNumericUpDownFindingObsMin.Enabled = true;
        }

        /// <summary>
        /// Responds to the button add click.
        /// </summary>
        private void kryptonButtonAdd_Click(object sender, EventArgs e)
        {
            if (kryptonListBoxColumns.SelectedIndex < 0)
            {
                return;
            }
            kryptonListBoxGroupByColumns.Items.Add(kryptonListBoxColumns.SelectedItem.ToString());
            kryptonListBoxColumns.Items.RemoveAt(kryptonListBoxColumns.SelectedIndex);
        }

        /// <summary>
        /// Responds to the button remove click.
        /// </summary>
        private void kryptonButtonRemove_Click(object sender, EventArgs e)
        {
            if (kryptonListBoxGroupByColumns.SelectedIndex < 0)
            {
                return;
            }

            kryptonListBoxGroupByColumns.Items.RemoveAt(kryptonListBoxGroupByColumns.SelectedIndex);

            var selectedValues = new List<string>();

            foreach (var item in kryptonListBoxGroupByColumns.Items)
            {
                selectedValues.Add(item.ToString());
            }
            kryptonListBoxColumns.Items.Clear();
            var unSelectedValues = _allColumns.Except(selectedValues);
            kryptonListBoxColumns.Items.AddRange(unSelectedValues.ToArray());
        }

        /// <summary>
        /// Responds to the listbox column changed.
        /// </summary>
        private void kryptonListBoxColumns_SelectedIndexChanged(object sender, EventArgs e)
        {
            kryptonListBoxGroupByColumns.ClearSelected();
            _columnSelected = true;
            EnableDisableControls();
        }

        /// <summary>
        /// Responds to the group by listbox column changed.
        /// </summary>
        private void kryptonListBoxGroupByColumns_SelectedIndexChanged(object sender, EventArgs e)
        {
            kryptonListBoxColumns.ClearSelected();
            _columnSelected = false;
            EnableDisableControls();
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

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SaveFindingsForm));
            this.kryptonButtonCancel = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonButtonOK = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonButtonAdd = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonButtonRemove = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonListBoxColumns = new ComponentFactory.Krypton.Toolkit.KryptonListBox();
            this.kryptonListBoxGroupByColumns = new ComponentFactory.Krypton.Toolkit.KryptonListBox();
            this.kryptonLabelColumns = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonLabelGroupBy = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonLabelFindingObservationMin = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonNumericUpDownFindingObsMin = new ComponentFactory.Krypton.Toolkit.KryptonNumericUpDown();
            this.SuspendLayout();
            // 
            // kryptonButtonCancel
            // 
            this.kryptonButtonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonButtonCancel.Location = new System.Drawing.Point(470, 349);
            this.kryptonButtonCancel.Name = "kryptonButtonCancel";
            this.kryptonButtonCancel.Size = new System.Drawing.Size(70, 25);
            this.kryptonButtonCancel.TabIndex = 16;
            this.kryptonButtonCancel.Values.Text = "Cancel";
            this.kryptonButtonCancel.Click += new System.EventHandler(this.kryptonButtonCancel_Click);
            // 
            // kryptonButtonOK
            // 
            this.kryptonButtonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonButtonOK.Location = new System.Drawing.Point(387, 349);
            this.kryptonButtonOK.Name = "kryptonButtonOK";
            this.kryptonButtonOK.Size = new System.Drawing.Size(70, 25);
            this.kryptonButtonOK.TabIndex = 15;
            this.kryptonButtonOK.Values.Text = "OK";
            this.kryptonButtonOK.Click += new System.EventHandler(this.kryptonButtonOK_Click);
            // 
            // kryptonButtonAdd
            // 
            this.kryptonButtonAdd.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.kryptonButtonAdd.Location = new System.Drawing.Point(239, 63);
            this.kryptonButtonAdd.Name = "kryptonButtonAdd";
            this.kryptonButtonAdd.Size = new System.Drawing.Size(75, 25);
            this.kryptonButtonAdd.TabIndex = 23;
            this.kryptonButtonAdd.Values.Text = "Add";
            this.kryptonButtonAdd.Click += new System.EventHandler(this.kryptonButtonAdd_Click);
            // 
            // kryptonButtonRemove
            // 
            this.kryptonButtonRemove.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.kryptonButtonRemove.Location = new System.Drawing.Point(239, 112);
            this.kryptonButtonRemove.Name = "kryptonButtonRemove";
            this.kryptonButtonRemove.Size = new System.Drawing.Size(75, 25);
            this.kryptonButtonRemove.TabIndex = 24;
            this.kryptonButtonRemove.Values.Text = "Remove";
            this.kryptonButtonRemove.Click += new System.EventHandler(this.kryptonButtonRemove_Click);
            // 
            // kryptonListBoxColumns
            // 
            this.kryptonListBoxColumns.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonListBoxColumns.Location = new System.Drawing.Point(12, 38);
            this.kryptonListBoxColumns.Name = "kryptonListBoxColumns";
            this.kryptonListBoxColumns.Size = new System.Drawing.Size(212, 298);
            this.kryptonListBoxColumns.TabIndex = 25;
            this.kryptonListBoxColumns.SelectedIndexChanged += new System.EventHandler(this.kryptonListBoxColumns_SelectedIndexChanged);
            // 
            // kryptonListBoxGroupByColumns
            // 
            this.kryptonListBoxGroupByColumns.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonListBoxGroupByColumns.Location = new System.Drawing.Point(329, 38);
            this.kryptonListBoxGroupByColumns.Name = "kryptonListBoxGroupByColumns";
            this.kryptonListBoxGroupByColumns.Size = new System.Drawing.Size(211, 298);
            this.kryptonListBoxGroupByColumns.TabIndex = 26;
            this.kryptonListBoxGroupByColumns.SelectedIndexChanged += new System.EventHandler(this.kryptonListBoxGroupByColumns_SelectedIndexChanged);
            // 
            // kryptonLabelColumns
            // 
            this.kryptonLabelColumns.Location = new System.Drawing.Point(12, 13);
            this.kryptonLabelColumns.Name = "kryptonLabelColumns";
            this.kryptonLabelColumns.Size = new System.Drawing.Size(61, 20);
            this.kryptonLabelColumns.TabIndex = 27;
            this.kryptonLabelColumns.Values.Text = "Columns:";
            // 
            // kryptonLabelGroupBy
            // 
            this.kryptonLabelGroupBy.Location = new System.Drawing.Point(329, 13);
            this.kryptonLabelGroupBy.Name = "kryptonLabelGroupBy";
            this.kryptonLabelGroupBy.Size = new System.Drawing.Size(64, 20);
            this.kryptonLabelGroupBy.TabIndex = 28;
            this.kryptonLabelGroupBy.Values.Text = "Group By:";
            // 
            // kryptonLabelFindingObservationMin
            // 
            this.kryptonLabelFindingObservationMin.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.kryptonLabelFindingObservationMin.Location = new System.Drawing.Point(12, 349);
            this.kryptonLabelFindingObservationMin.Name = "kryptonLabelFindingObservationMin";
            this.kryptonLabelFindingObservationMin.Size = new System.Drawing.Size(148, 20);
            this.kryptonLabelFindingObservationMin.TabIndex = 30;
            this.kryptonLabelFindingObservationMin.Values.Text = "Finding Observation Min:";
            // 
            // kryptonNumericUpDownFindingObsMin
            // 
            this.kryptonNumericUpDownFindingObsMin.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.kryptonNumericUpDownFindingObsMin.Location = new System.Drawing.Point(166, 347);
            this.kryptonNumericUpDownFindingObsMin.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.kryptonNumericUpDownFindingObsMin.Name = "kryptonNumericUpDownFindingObsMin";
            this.kryptonNumericUpDownFindingObsMin.Size = new System.Drawing.Size(58, 22);
            this.kryptonNumericUpDownFindingObsMin.TabIndex = 31;
            this.kryptonNumericUpDownFindingObsMin.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // SaveFindingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(552, 385);
            this.Controls.Add(this.kryptonNumericUpDownFindingObsMin);
            this.Controls.Add(this.kryptonLabelFindingObservationMin);
            this.Controls.Add(this.kryptonLabelGroupBy);
            this.Controls.Add(this.kryptonLabelColumns);
            this.Controls.Add(this.kryptonListBoxGroupByColumns);
            this.Controls.Add(this.kryptonListBoxColumns);
            this.Controls.Add(this.kryptonButtonRemove);
            this.Controls.Add(this.kryptonButtonAdd);
            this.Controls.Add(this.kryptonButtonCancel);
            this.Controls.Add(this.kryptonButtonOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "SaveGroupFindingsForm";
            this.Text = "Create Findings";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
