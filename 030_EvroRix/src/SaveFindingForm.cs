/*
 * Edits one finding in a dialog. The caller sets FindingContent and Finding (and optionally
 * FindingActionEnum), then calls ShowDialog, which always runs Initialize to copy the content into
 * the controls. Editing the name box re-runs the name check, which enables OK only for a non-blank
 * name that no other project finding uses. OK writes the edits back through UpdateFinding; for
 * Distribution findings whose type changed, it recomputes the value and rebuilds the grid-cell
 * entry. Setting the form's own DialogResult to OK raises OnSaveFindingFormButtonClicked, and the
 * window only opens or closes under the EvroRix owner during a Search project action.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using System.ComponentModel;
using ComponentFactory.Krypton.Toolkit;

namespace EvroRix
{
    public class SaveFindingForm : KryptonForm
    {
        public delegate void SaveFindingFormButtonClickedEventHandler(object sender, EventArgs e);

        /// <summary>
        /// Raised only from the DialogResult setter, and only when the new value is OK; Cancel or a
        /// window-close result raises nothing.
        /// </summary>
        public event SaveFindingFormButtonClickedEventHandler OnSaveFindingFormButtonClicked;

        // Fields
        private FindingContent m_findingContent;

        /// <summary>
        /// Receives the edited Description and, for input findings, the edited Name; must be set
        /// before ShowDialog, because Initialize reads its Description.
        /// </summary>
        private Finding m_finding;

        /// <summary>
        /// Backs the DialogResult property declared below, which hides Form.DialogResult.
        /// ShowDialog and SetDefaultValues write this field directly so that resetting it does not
        /// raise the event.
        /// </summary>
        private DialogResult m_dr;

        /// <summary>
        /// Chooses the dialog title in Initialize; a value other than Create, Edit or Replace
        /// leaves the previous title in place.
        /// </summary>
        private GlobalDefinitions.FindingActionEnum m_findingActionEnum;

        private GlobalDefinitions.ApplicationControls m_currentControl = GlobalDefinitions.ApplicationControls.Undefined;

        /// <summary>
        /// Constructor
        /// </summary>
        public SaveFindingForm()
        {
            InitializeComponent();

            // Set default values
            SetDefaultValues();
        }

        public FindingContent FindingContent
        {
            get
            {
                return m_findingContent;
            }
            set
            {
                m_findingContent = value;
            }
        }

        public Finding Finding
        {
            get
            {
                return m_finding;
            }
            set
            {
                m_finding = value;
            }
        }

        /// <summary>
        /// Hides Form.DialogResult, so assigning it neither ends the modal loop nor closes the
        /// window; the button handlers call Close for that.
        /// </summary>
        public DialogResult DialogResult
        {
            get
            {
                return m_dr;
            }
            private set
            {
                // Update value
                m_dr = value;

                // OK is pressed
                if ((OnSaveFindingFormButtonClicked != null) && (m_dr == DialogResult.OK))
                {
                    // Call subscriptor
                    OnSaveFindingFormButtonClicked(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Get FindingActionEnum value for Save Finding action
        /// </summary>
        /// Create: Create a new finding;
        /// Edit: Edit a existing finding;
        /// Replace: Replace a existing finding.
        public GlobalDefinitions.FindingActionEnum FindingActionEnum
        {
            get
            {
                return m_findingActionEnum;
            }
            set
            {
                m_findingActionEnum = value;
            }
        }

        public GlobalDefinitions.ApplicationControls CurrentControl
        {
            get
            {
                return m_currentControl;
            }
            set
            {
                m_currentControl = value;
            }
        }

        /// <summary>
        /// Initialize always runs, even when the dialog is not shown, so FindingContent and Finding
        /// must not be null. The dialog opens only under the EvroRix owner with no project
        /// action pending.
        /// </summary>
        public new void ShowDialog()
        {
            // Initialize Save Finding Form
            Initialize();

            if ((ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                && (ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Search))
            {
                // Reset before the modal loop, so that a value set by a button during the loop can
                // be told apart afterwards.
                m_dr = DialogResult.None;

                // Closing a modal form without a button normally yields Cancel here.
                System.Windows.Forms.DialogResult result = base.ShowDialog();

                // Keep a result already chosen by the OK or Cancel button
                if (m_dr == DialogResult.None)
                {
                    // Reached only when no button set a result, e.g. the title-bar close; the
                    // value is then usually Cancel, so the event is not raised.
                    DialogResult = result;
                }
            }
        }

        /// <summary>
        /// Runs from the constructor and nulls both FindingContent and Finding, so a caller that
        /// skips setting them makes Initialize fail on the first dereference.
        /// </summary>
        public void SetDefaultValues()
        {
            m_dr = DialogResult.None;

            m_findingActionEnum = GlobalDefinitions.FindingActionEnum.Create;

            m_currentControl = GlobalDefinitions.ApplicationControls.Undefined;

            m_findingContent = null;
            m_finding = null;
        }

        public System.Windows.Forms.TextBox GetFindingNameTextBox()
        {
            return textBoxFindingName;
        }

        public System.Windows.Forms.TextBox GetFindingValueTextBox()
        {
            return textBoxFindingValue;
        }

        public System.Windows.Forms.TextBox GetFindingMethodTextBox()
        {
            return textBoxFindingMethod;
        }

        public System.Windows.Forms.ComboBox GetFindingType()
        {
            return comboBoxType;
        }

        public System.Windows.Forms.TextBox GetFindingDescriptionTextBox()
        {
            return textBoxFindingDescription;
        }

        public KryptonButton GetOKButton()
        {
            return kryptonButtonOK;
        }

        private void Initialize()
        {
            if (m_findingActionEnum == GlobalDefinitions.FindingActionEnum.Create)
            {
                Text = "Create Finding";
            }
            else if (m_findingActionEnum == GlobalDefinitions.FindingActionEnum.Edit)
            {
                Text = "Edit Finding";
            }
            else if (m_findingActionEnum == GlobalDefinitions.FindingActionEnum.Replace)
            {
                Text = "Replace Finding";
            }

            // Assigning new text raises TextChanged, which runs the duplicate-name check against
            // m_findingContent.FindingId and sets whether OK is enabled.
            textBoxFindingName.Text = m_findingContent.Name;
            // Places the caret at the start with nothing selected.
            textBoxFindingName.Select(0, 0);

            // Curve-fit values use the application's decimal setting and the current culture.
            // Every other method uses round-trip "R" formatting. Either way Value must hold a
            // number, because Value.Value throws on null.
            if ((m_findingContent.Method == "Curve Fit") || (m_findingContent.Method == "MultiCurve Fit"))
            {
                textBoxFindingValue.Text = GlobalDefinitions.ConvertNullableDoubleToString(m_findingContent.Value, GlobalDefinitions.FormattedStyle(m_findingContent.Value.Value, ApplicationSpace.ApplicationOptions.Decimal), System.Globalization.CultureInfo.CurrentCulture);
            }
            else
            {
                textBoxFindingValue.Text = m_findingContent.Value.Value.ToString("R");
            }

            textBoxFindingMethod.Text = m_findingContent.Method;

            // Runs after the method box is filled; GetTypeList reads the same
            // FindingContent.Method to decide the list.
            SetType();

            textBoxFindingDescription.Text = m_finding.Description;

            textBoxFindingDescription.Focus();
        }

        /// <summary>
        /// Fills the type list and selects the entry equal to the content's current Type. If no
        /// entry matches, nothing is selected, because clearing the items resets the selection.
        /// </summary>
        private void SetType()
        {
            comboBoxType.Items.Clear();

            foreach (string type in GetTypeList(m_findingContent))
            {
                comboBoxType.Items.Add(type.ToString());
            }

            for (int i = 0; i < comboBoxType.Items.Count; i++)
            {
                if (comboBoxType.Items[i].ToString() == m_findingContent.Type)
                {
                    comboBoxType.SelectedIndex = i;

                    break;
                }
            }

            // The list is editable only under batch finding creation; otherwise it holds just the
            // current type and stays disabled.
            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation)
            {
                comboBoxType.Enabled = true;
            }
            else
            {
                comboBoxType.Enabled = false;
            }
        }

        /// <summary>
        /// ok button is clicked
        /// </summary>
        public void kryptonButtonOK_Click(object sender, EventArgs e)
        {
            // OK button has been disabled
            if (!kryptonButtonOK.Enabled)
            {
                // Throw exception
                throw new Exception("OK button is disabled!");
            }

            // With no content, nothing is written back and no event is raised, but the close step
            // below still runs.
            if (m_findingContent != null)
            {
                // Update the finding of FindingTable according to input form
                UpdateFinding();

                // Goes through the property setter, which raises OnSaveFindingFormButtonClicked.
                DialogResult = DialogResult.OK;
            }

            // Outside EvroRix-owned Search mode the form stays open; a caller driving the buttons
            // directly reads DialogResult afterwards.
            if ((ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                && (ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Search))
            {
                this.Close();
            }
        }

        /// <summary>
        /// cancel button is clicked
        /// </summary>
        public void kryptonButtonCancel_Click(object sender, EventArgs e)
        {
            // Records Cancel without raising the event, since the setter fires only for OK.
            DialogResult = DialogResult.Cancel;

            if ((ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                && (ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Search))
            {
                this.Close();
            }
        }

        /// <summary>
        /// new finding name
        /// </summary>
        private bool HasDuplicatedName(string newFindingName)
        {
            // Find the finding corresponding to findingId
            Finding finding = ApplicationSpace.Workspace.GetFinding(m_findingContent.FindingId);

            // If the content's FindingId matches no workspace finding, every name counts as free.
            if (finding != null)
            {
                // Traverse each item in ProjectFindings stack
                foreach (Finding existingFinding in ApplicationSpace.Workspace.ProjectFindings)
                {
                    // Skips the finding being edited, so keeping its current name is allowed. The
                    // comparison is case-sensitive: "Peak" and "peak" are different names.
                    if ((existingFinding.Id != finding.Id)
                        && (existingFinding.Name == newFindingName))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Copies the name box into the content and the description into the finding; the combo box
        /// is read only for Distribution findings.
        /// </summary>
        private void UpdateFinding()
        {
            m_findingContent.Name = textBoxFindingName.Text;

            m_finding.Description = textBoxFindingDescription.Text;

            // Only input findings take the new name onto the Finding itself.
            if (m_finding.Type == GlobalDefinitions.FindingType.InputFinding)
            {
                m_finding.Name = m_findingContent.Name;
            }

            // A changed statistic type changes the finding's value and the grid cell it points to,
            // so both are rebuilt.
            if (m_findingContent.Method == "Distribution")
            {
                string selectedType = comboBoxType.SelectedItem.ToString();

                if (m_findingContent.Type != selectedType)
                {
                    m_findingContent.Type = selectedType;

                    // Update value
                    double? value = FindingValidationEngine.GetStatisticValue(m_findingContent.DistributionDataTable, selectedType);

                    m_findingContent.Value = value;

                    // Update associated DataGridViewControl
                    String oldCtrl = ApplicationSpace.DistributionFinderUserControl.GetStatisticsDataGridView().Name;
                    // Removes the old entry under the statistics grid's name, so the Add below
                    // does not throw on a duplicate key.
                    if (m_findingContent.DataGridViewControlDict.ContainsKey(oldCtrl))
                    {
                        m_findingContent.DataGridViewControlDict.Remove(oldCtrl);
                    }

                    DataGridViewControl ctrl = new DataGridViewControl();
                    ctrl.Name = oldCtrl;

                    // Single quotes are doubled to form a valid Select string literal, e.g. a type
                    // O'x becomes 'O''x'.
                    DataRow[] drs = m_findingContent.DistributionDataTable.Select("[Statistics] = '" + m_findingContent.Type.Replace("'", "''") + "'");
                    // With zero or several matching rows, no entry is re-added, and the dictionary
                    // then has no entry for this grid.
                    if (drs.Length == 1)
                    {
                        DataGridViewControl.SelectedCellClass selectedCell = new DataGridViewControl.SelectedCellClass();

                        // The selected cell is the matching row's position in the table and the
                        // index of its "Data" column; IndexOf gives -1 if that column is missing.
                        selectedCell.RowIndex = m_findingContent.DistributionDataTable.Rows.IndexOf(drs[0]);
                        selectedCell.ColumnIndex = m_findingContent.DistributionDataTable.Columns.IndexOf("Data");

                        ctrl.SelectedCells.SelectedCellList.Add(selectedCell);

                        m_findingContent.DataGridViewControlDict.Add(oldCtrl, ctrl);
                    }
                }
            }
        }

        private void textBoxFindingName_TextChanged(object sender, EventArgs e)
        {
            string warningMessage = "";

            // IsNullOrWhiteSpace alone would also catch the empty case. A blank name disables OK
            // but leaves any earlier warning text in the label.
            if (string.IsNullOrEmpty(textBoxFindingName.Text) || string.IsNullOrWhiteSpace(textBoxFindingName.Text))
            {
                kryptonButtonOK.Enabled = false;
            }
            else if (HasDuplicatedName(textBoxFindingName.Text))
            {
                // A duplicate shows this two-line message and disables OK until the name changes
                // again.
                warningMessage = "This finding name already exists.";
                warningMessage += "\nPlease select a new name.";

                kryptonLabelWarningMessage.Values.Text = warningMessage;

                kryptonButtonOK.Enabled = false;
            }
            else
            {
                kryptonLabelWarningMessage.Values.Text = "";

                kryptonButtonOK.Enabled = true;
            }
        }

        /// <summary>
        /// Returns an empty list for null content. Under batch creation a Distribution finding gets
        /// the nine statistics below; SetType then selects the one equal to the current Type, and
        /// UpdateFinding recomputes the value when another is picked.
        /// </summary>
        private List<string> GetTypeList(FindingContent fc)
        {
            List<string> ret = new List<string>();

            if (fc == null) return ret;

            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation && fc.Method == "Distribution")
            {
                ret.Add("Min");
                ret.Add("Max");
                ret.Add("25%");
                ret.Add("75%");
                ret.Add("Mean");
                ret.Add("Median");
                ret.Add("Mode");
                ret.Add("Standard Deviation");
                ret.Add("Coefficient of Variation");
            }
            else
            {
                // Any other case offers only the current type, so the selection cannot change it.
                ret.Add(fc.Type);
            }

            return ret;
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SaveFindingForm));
            this.textBoxFindingName = new System.Windows.Forms.TextBox();
            this.kryptonLabelSelectFindingName = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonLabelFindingDecription = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.textBoxFindingDescription = new System.Windows.Forms.TextBox();
            this.kryptonLabelValue = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.textBoxFindingValue = new System.Windows.Forms.TextBox();
            this.kryptonLabelMethod = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.textBoxFindingMethod = new System.Windows.Forms.TextBox();
            this.kryptonLabelWarningMessage = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonButtonOK = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonButtonCancel = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonLabelType = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.comboBoxType = new System.Windows.Forms.ComboBox();
            this.SuspendLayout();
            // 
            // textBoxFindingName
            // 
            this.textBoxFindingName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxFindingName.Location = new System.Drawing.Point(67, 8);
            this.textBoxFindingName.Name = "textBoxFindingName";
            this.textBoxFindingName.Size = new System.Drawing.Size(271, 20);
            this.textBoxFindingName.TabIndex = 0;
            this.textBoxFindingName.TextChanged += new System.EventHandler(this.textBoxFindingName_TextChanged);
            // 
            // kryptonLabelSelectFindingName
            // 
            this.kryptonLabelSelectFindingName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelSelectFindingName.Location = new System.Drawing.Point(8, 8);
            this.kryptonLabelSelectFindingName.Name = "kryptonLabelSelectFindingName";
            this.kryptonLabelSelectFindingName.Size = new System.Drawing.Size(46, 20);
            this.kryptonLabelSelectFindingName.TabIndex = 1;
            this.kryptonLabelSelectFindingName.Values.Text = "Name:";
            // 
            // kryptonLabelFindingDecription
            // 
            this.kryptonLabelFindingDecription.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelFindingDecription.Location = new System.Drawing.Point(8, 168);
            this.kryptonLabelFindingDecription.Name = "kryptonLabelFindingDecription";
            this.kryptonLabelFindingDecription.Size = new System.Drawing.Size(75, 20);
            this.kryptonLabelFindingDecription.TabIndex = 2;
            this.kryptonLabelFindingDecription.Values.Text = "Description:";
            // 
            // textBoxFindingDescription
            // 
            this.textBoxFindingDescription.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxFindingDescription.Location = new System.Drawing.Point(12, 194);
            this.textBoxFindingDescription.Multiline = true;
            this.textBoxFindingDescription.Name = "textBoxFindingDescription";
            this.textBoxFindingDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBoxFindingDescription.Size = new System.Drawing.Size(326, 143);
            this.textBoxFindingDescription.TabIndex = 3;
            // 
            // kryptonLabelValue
            // 
            this.kryptonLabelValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelValue.Location = new System.Drawing.Point(8, 48);
            this.kryptonLabelValue.Name = "kryptonLabelValue";
            this.kryptonLabelValue.Size = new System.Drawing.Size(44, 20);
            this.kryptonLabelValue.TabIndex = 8;
            this.kryptonLabelValue.Values.Text = "Value:";
            // 
            // textBoxFindingValue
            // 
            this.textBoxFindingValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxFindingValue.Enabled = false;
            this.textBoxFindingValue.Location = new System.Drawing.Point(67, 48);
            this.textBoxFindingValue.Name = "textBoxFindingValue";
            this.textBoxFindingValue.Size = new System.Drawing.Size(271, 20);
            this.textBoxFindingValue.TabIndex = 7;
            // 
            // kryptonLabelMethod
            // 
            this.kryptonLabelMethod.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelMethod.Location = new System.Drawing.Point(8, 88);
            this.kryptonLabelMethod.Name = "kryptonLabelMethod";
            this.kryptonLabelMethod.Size = new System.Drawing.Size(56, 20);
            this.kryptonLabelMethod.TabIndex = 10;
            this.kryptonLabelMethod.Values.Text = "Method:";
            // 
            // textBoxFindingMethod
            // 
            this.textBoxFindingMethod.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxFindingMethod.Enabled = false;
            this.textBoxFindingMethod.Location = new System.Drawing.Point(67, 88);
            this.textBoxFindingMethod.Name = "textBoxFindingMethod";
            this.textBoxFindingMethod.Size = new System.Drawing.Size(271, 20);
            this.textBoxFindingMethod.TabIndex = 9;
            // 
            // kryptonLabelWarningMessage
            // 
            this.kryptonLabelWarningMessage.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelWarningMessage.Location = new System.Drawing.Point(185, 380);
            this.kryptonLabelWarningMessage.Name = "kryptonLabelWarningMessage";
            this.kryptonLabelWarningMessage.Size = new System.Drawing.Size(6, 2);
            this.kryptonLabelWarningMessage.TabIndex = 1;
            this.kryptonLabelWarningMessage.Values.Text = "";
            // 
            // kryptonButtonOK
            // 
            this.kryptonButtonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonButtonOK.Location = new System.Drawing.Point(199, 357);
            this.kryptonButtonOK.Name = "kryptonButtonOK";
            this.kryptonButtonOK.Size = new System.Drawing.Size(65, 25);
            this.kryptonButtonOK.TabIndex = 11;
            this.kryptonButtonOK.Values.Text = "OK";
            this.kryptonButtonOK.Click += new System.EventHandler(this.kryptonButtonOK_Click);
            // 
            // kryptonButtonCancel
            // 
            this.kryptonButtonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonButtonCancel.Location = new System.Drawing.Point(273, 357);
            this.kryptonButtonCancel.Name = "kryptonButtonCancel";
            this.kryptonButtonCancel.Size = new System.Drawing.Size(65, 25);
            this.kryptonButtonCancel.TabIndex = 12;
            this.kryptonButtonCancel.Values.Text = "Cancel";
            this.kryptonButtonCancel.Click += new System.EventHandler(this.kryptonButtonCancel_Click);
            // 
            // kryptonLabelType
            // 
            this.kryptonLabelType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelType.Location = new System.Drawing.Point(8, 128);
            this.kryptonLabelType.Name = "kryptonLabelType";
            this.kryptonLabelType.Size = new System.Drawing.Size(39, 20);
            this.kryptonLabelType.TabIndex = 14;
            this.kryptonLabelType.Values.Text = "Type:";
            // 
            // comboBoxType
            // 
            this.comboBoxType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxType.FormattingEnabled = true;
            this.comboBoxType.Location = new System.Drawing.Point(67, 126);
            this.comboBoxType.Name = "comboBoxType";
            this.comboBoxType.Size = new System.Drawing.Size(271, 21);
            this.comboBoxType.TabIndex = 15;
            // 
            // SaveFindingForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(350, 394);
            this.Controls.Add(this.comboBoxType);
            this.Controls.Add(this.kryptonLabelType);
            this.Controls.Add(this.kryptonButtonCancel);
            this.Controls.Add(this.kryptonButtonOK);
            this.Controls.Add(this.kryptonLabelWarningMessage);
            this.Controls.Add(this.kryptonLabelMethod);
            this.Controls.Add(this.textBoxFindingMethod);
            this.Controls.Add(this.kryptonLabelValue);
            this.Controls.Add(this.textBoxFindingValue);
            this.Controls.Add(this.textBoxFindingDescription);
            this.Controls.Add(this.kryptonLabelFindingDecription);
            this.Controls.Add(this.kryptonLabelSelectFindingName);
            this.Controls.Add(this.textBoxFindingName);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "SaveFindingForm";
            this.Text = "Create Finding";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox textBoxFindingName;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelSelectFindingName;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelFindingDecription;
        private System.Windows.Forms.TextBox textBoxFindingDescription;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelValue;
        private System.Windows.Forms.TextBox textBoxFindingValue;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelMethod;
        private System.Windows.Forms.TextBox textBoxFindingMethod;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelWarningMessage;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonOK;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonCancel;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelType;
        private System.Windows.Forms.ComboBox comboBoxType;
        private IContainer components;
    }
}
