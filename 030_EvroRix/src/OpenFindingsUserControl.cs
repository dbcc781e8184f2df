/*
 * Shows the project's findings in a tree grid and lets the user open, edit, delete and copy them.
 * UpdateControls rebuilds every row from Workspace.ProjectFindings whenever the workspace reports
 * a finding change or the data format changes. Cost-object findings become bold parent rows with
 * their contents as children; other findings put their contents directly at the top level. A
 * right-click stores the picked finding and content in m_selectedFinding and
 * m_selectedFindingContent and rebuilds the shared menu strip, and the menu handlers act on those
 * fields. Delete and Edit only open the shared message box or save form, and the result comes back
 * through their button-clicked events, which the constructor subscribes to.
 */
using ComponentFactory.Krypton.Toolkit;
using System;
using System.CodeDom;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace EvroRix
{
    public class OpenFindingsUserControl : EvroRixBaseControl
    {
        #region Data Member(s)
        /// <summary>
        /// The content the open, edit and delete actions work on. It is set by a right-click, a
        /// double-click or an added equation, and it holds the result of Copy() rather than the
        /// workspace's own object in most of those paths.
        /// </summary>
        private FindingContent m_selectedFindingContent;
        /// <summary>
        /// Set only by the right-click handler. When a parent row is picked and no content is
        /// selected, delete falls back to this finding.
        /// </summary>
        private Finding m_selectedFinding;
        private ToolTip m_toolTip;

        /// <summary>
        /// Stays null until a header paint runs with batch finding creation on. It is set back to
        /// null when the project closes, so a fresh checkbox is created later.
        /// </summary>
        private CheckBox _headerCheckBox;

        private IContainer components;
        /// <summary>
        /// Rows come only from UpdateControls. Parent rows have a null Value and an empty
        /// FindingContentId, and the handlers below use this to tell them apart from content rows.
        /// </summary>
        private TreeGridView treeGridViewFindings;
        /// <summary>
        /// Tree column that holds the running number UpdateControls gives each finding.
        /// </summary>
        private TreeGridColumn Row;
        private DataGridViewTextBoxColumn FindingName;
        private DataGridViewTextBoxColumn Value;
        private DataGridViewTextBoxColumn Method;
        private DataGridViewTextBoxColumn Type;
        private DataGridViewTextBoxColumn Equation;
        private DataGridViewTextBoxColumn RSqaure;
        private DataGridViewTextBoxColumn StandardErrorDeviation;
        private DataGridViewTextBoxColumn Description;
        /// <summary>
        /// Hidden key columns. ShowHideAllColumns leaves them out, so they stay invisible while the
        /// other columns are shown or hidden.
        /// </summary>
        private DataGridViewTextBoxColumn FindingId;
        private DataGridViewTextBoxColumn FindingContentId;

        #endregion
        /// <summary>
        /// The grid must exist before SetDefaultValues touches it, so InitializeComponent runs
        /// first. The handlers are attached to shared objects in ApplicationSpace, so their events
        /// also fire when other controls use those forms.
        /// </summary>
        public OpenFindingsUserControl()
        {
            InitializeComponent();
            ApplicationSpace.Workspace.OnProjectChanged += Workspace_OnProjectChanged;
            ApplicationSpace.Workspace.OnFindingAdded += Workspace_OnFindingAdded;
            ApplicationSpace.Workspace.OnFindingDeleted += Workspace_OnFindingDeleted;
            ApplicationSpace.Workspace.OnFindingEdited += Workspace_OnFindingEdited;
            ApplicationSpace.Workspace.OnFindingUpdated += Workspace_OnFindingUpdated;
            ApplicationSpace.Workspace.OnAddFindingEquation += Workspace_OnAddFindingEquation;
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked += EvroRixMessageBox_OnMessageBoxButtonClicked;
            ApplicationSpace.SaveFindingForm.OnSaveFindingFormButtonClicked += SaveFindingForm_OnSaveFindingFormButtonClicked;
            ApplicationSpace.CalibrateFindingsForm.OnCalibrateFindingsFormButtonClicked += CalibrateFindingsForm_OnCalibrateFindingsFormButtonClicked;
            ApplicationSpace.ApplicationOptions.OnDataFormatChanged += ApplicationOptions_OnDataFormatChanged;

            SetDefaultValues();
        }
        #region Public Method(s)
        /// <summary>
        /// Hides the data columns until UpdateControls has filled the grid and shows them again.
        /// </summary>
        public void SetDefaultValues()
        {
            ShowHideAllColumns(false);
            treeGridViewFindings.BackgroundColor = GlobalDefinitions.ControlDefaultBackColor;
        }

        /// <summary>
        /// Runs for every button click on the shared message box. It acts only when the pending
        /// action is DeleteFinding and the answer is Yes, which is the state mnuDeleteFinding_Click
        /// sets up.
        /// </summary>
        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, EventArgs e)
        {
            if(ApplicationSpace.EvroRixMessageBox == null) { return; }

            if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.DeleteFinding &&
                ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes)
            {
                // If a content is selected, only that content is deleted. Otherwise the whole
                // finding picked from a parent row is deleted.
                if (m_selectedFindingContent != null)
                {
                    ApplicationSpace.Workspace.DeleteFindingContent(m_selectedFindingContent);
                }
                else
                {
                    ApplicationSpace.Workspace.DeleteFinding(m_selectedFinding);
                }
                // Only the content is cleared here. m_selectedFinding keeps its value until the
                // next right-click resets it.
                m_selectedFindingContent = null;
            }
        }

        /// <summary>
        /// The save form is shared, so the CurrentControl and Edit checks ensure that only an edit
        /// started from this grid's Edit menu reaches Workspace.EditFinding.
        /// </summary>
        private void SaveFindingForm_OnSaveFindingFormButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.SaveFindingForm.DialogResult == DialogResult.OK &&
                ApplicationSpace.SaveFindingForm.CurrentControl == GlobalDefinitions.ApplicationControls.Findings && 
                ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Edit)
            {
                ApplicationSpace.Workspace.EditFinding(ApplicationSpace.SaveFindingForm.Finding, ApplicationSpace.SaveFindingForm.FindingContent);
            }
        }

        private void CalibrateFindingsForm_OnCalibrateFindingsFormButtonClicked(object sender, EventArgs e)
        {
            if(ApplicationSpace.CalibrateFindingsForm.DialogResult == DialogResult.OK)
            {

            }
        }
        #endregion

        #region Public and Internal Control Access Method(s)
        /// <summary>
        /// Returns the tree grid typed as a plain DataGridView for callers outside this control.
        /// </summary>
        public DataGridView GetDataGridView()
        {
            return treeGridViewFindings;
        }
        #endregion

        #region Workspace Event Handling
        /// <summary>
        /// Reacts only when the project has closed. It empties the grid, drops the header checkbox
        /// so a new one is built for the next project, hides the columns and resets the title.
        /// </summary>
        private void Workspace_OnProjectChanged(object sender, EventArgs e)
        {
            if (!ApplicationSpace.Workspace.Project.IsOpen)
            {
                treeGridViewFindings.Nodes.Clear();
                treeGridViewFindings.Controls.Remove(_headerCheckBox);
                _headerCheckBox = null;
                ShowHideAllColumns(false);
                PageTitle = "Findings";
            }
        }

        /// <summary>
        /// Added, deleted and edited events rebuild the grid with no timestamp in the title.
        /// </summary>
        private void Workspace_OnFindingAdded(object sender, EventArgs e)
        {
            UpdateControls(false);
        }

        private void Workspace_OnFindingDeleted(object sender, EventArgs e)
        {
            UpdateControls(false);
        }

        private void Workspace_OnFindingEdited(object sender, EventArgs e)
        {
            UpdateControls(false);
        }

        /// <summary>
        /// Only this event passes true, so the title can show the time of the update.
        /// </summary>
        private void Workspace_OnFindingUpdated(object sender, EventArgs e)
        {
            UpdateControls(true);
        }

        /// <summary>
        /// Selects the content carried by the event and opens it first, then forwards the same
        /// event to the curve and multi-curve chart controls in that order.
        /// </summary>
        private void Workspace_OnAddFindingEquation(object sender, MyEventArgs e)
        {
            m_selectedFindingContent = e.MyDataStruct.FindingContent.Copy();
            OpenFinding();
            ApplicationSpace.CurveFinderUserControl.GetCurveEquationCurveUserControl().AddFindingEquation(sender, e);
            ApplicationSpace.MultiCurveFinderUserControl.GetMultiCurveChartUserControl().AddFindingEquation(sender, e);
        }

        #endregion
        /// <summary>
        /// Rebuilds the whole grid from Workspace.ProjectFindings and then sets the page title from
        /// the count of invalid findings. isUpdated matters only when no finding is invalid; it
        /// adds the current short time to the title.
        /// </summary>
        private void UpdateControls(bool isUpdated)
        {
            // One bold font shared by every parent row in this rebuild.
            Font boldFont = new Font(treeGridViewFindings.DefaultCellStyle.Font, FontStyle.Bold);

            treeGridViewFindings.Nodes.Clear();

            // Declares the three measure columns as double before rows are added, so their cells
            // carry numbers rather than text.
            foreach(DataGridViewColumn dgvColumn in treeGridViewFindings.Columns)
            {
                if(dgvColumn.Name == "Value" || dgvColumn.Name == "RSqaure" || dgvColumn.Name == "StandardErrorDeviation")
                {
                    dgvColumn.ValueType = typeof(double);   
                }
            }

            // Numbering is per finding, not per content row. Every content of a finding shares its
            // finding's number.
            int id = 1;
            foreach(Finding aFinding in ApplicationSpace.Workspace.ProjectFindings)
            {
                TreeGridNode treeGridNode = null;
                // Only cost-object findings get a parent row. For other findings treeGridNode
                // stays null, and their contents are added at the top level below.
                if (aFinding.Type == GlobalDefinitions.FindingType.CostObjectFinding)
                {
                    // A cost-object finding with no contents is skipped before id++, so it uses no
                    // number. For example, findings A (empty), B and C are numbered 1 and 2.
                    if (aFinding.FindingContents.Count <= 0) { continue; }

                    // The arguments follow the column order Row, FindingName, Value, Method, Type,
                    // Equation, RSqaure, StandardErrorDeviation, Description, FindingId,
                    // FindingContentId. The null Value and empty FindingContentId mark this row as
                    // a parent.
                    treeGridNode = treeGridViewFindings.Nodes.Add(id, aFinding.Name, null, "", "", "", null, null, "", aFinding.Id, "");
                    treeGridNode.DefaultCellStyle.Font = boldFont;

                    // A parent is painted red when its own validation fails. Each child is checked
                    // on its own below.
                    if (!aFinding.UpdateValidation.IsValid())
                    {
                        treeGridNode.DefaultCellStyle.ForeColor = Color.Red;
                    }
                }


                foreach (DictionaryEntry fcEntry in aFinding.FindingContents)
                {
                    FindingContent findingContent = (FindingContent)fcEntry.Value;
                    double? val = findingContent.Value;
                    double? rSquare = findingContent.RSquare;
                    double? stdEstdD = findingContent.StdEOrStdD;
                    // Rounding is applied only for the two curve-fit methods, and other methods
                    // show the stored numbers. With Decimal set to 2, an R² of 0.98765 is shown as
                    // 0.99. Math.Round uses round-half-to-even by default.
                    if (findingContent.Method == "Curve Fit" ||
                        findingContent.Method == "MultiCurve Fit")
                    {
                        if (val.HasValue)
                        {
                            val = Math.Round(val.Value, (int)ApplicationSpace.ApplicationOptions.Decimal);
                        }
                        if (rSquare.HasValue)
                        {
                            rSquare = Math.Round(rSquare.Value, (int)ApplicationSpace.ApplicationOptions.Decimal);
                        }
                        if (stdEstdD.HasValue)
                        {
                            stdEstdD = Math.Round(stdEstdD.Value, (int)ApplicationSpace.ApplicationOptions.Decimal);
                        }
                    }

                    // Builds the displayed equation text from the content's equation form and
                    // coefficients.
                    string equationStr = GlobalDefinitions.Equation.GetFullForm(findingContent.Equation.Form, findingContent.Equation.Coefficients);
                    TreeGridNode childTreeGridNode = null;
                    // With no parent row, the content becomes a top-level row, which is the case
                    // for every non-cost-object finding.
                    if (treeGridNode == null)
                    {
                        childTreeGridNode = treeGridViewFindings.Nodes.Add(id, findingContent.Name, val, findingContent.Method,
                                    findingContent.Type, equationStr, rSquare, stdEstdD, aFinding.Description, aFinding.Id, findingContent.Id);
                    }
                    else
                    {
                        childTreeGridNode = treeGridNode.Nodes.Add(id, findingContent.Name, val, findingContent.Method,
                                findingContent.Type, equationStr, rSquare, stdEstdD, aFinding.Description, aFinding.Id, findingContent.Id);
                    }
                    if (!findingContent.UpdateValidation.IsValid())
                    {
                        childTreeGridNode.DefaultCellStyle.ForeColor = Color.Red;
                    }
                }
                id++;
            }

            // Columns are sized after all rows exist so they fit the final content. They are made
            // visible only at the end of the rebuild.
            treeGridViewFindings.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells);
            GlobalDefinitions.ApplyDataFormat(treeGridViewFindings, ApplicationSpace.ApplicationOptions.Decimal);
            treeGridViewFindings.ClearSelection();
            ShowHideAllColumns(true);

            // Zero invalid findings gives "Findings", with the update time when isUpdated is true.
            // One gives "Findings: 1 invalid finding", and for example 3 gives "Findings: 3
            // invalid findings".
            int numberOfInvalidFindings = ApplicationSpace.Workspace.GetNumberOfInvalidFindingsCount();
            string invalidNumberStr = DateTime.Now.ToShortTimeString() + "";
            if (numberOfInvalidFindings == 0)
            {
                if (isUpdated)
                {
                    PageTitle = "Findings (updated at " + invalidNumberStr + ")";
                }
                else
                {
                    PageTitle = "Findings";
                }
            }
            else if (numberOfInvalidFindings == 1)
            {
                PageTitle = string.Format("Findings: {0} invalid finding", numberOfInvalidFindings);
            }
            else
            {
                PageTitle = string.Format("Findings: {0} invalid findings", numberOfInvalidFindings);
            }
        }

        /// <summary>
        /// Menu handler. It does nothing unless a right-click has selected a content.
        /// </summary>
        private void mnuOpenFinding_Click(object sender, EventArgs e)
        {
            if (m_selectedFindingContent == null) { return; }
            OpenFinding();
        }

        /// <summary>
        /// Looks up the finding by the content's FindingId and fills the shared save form before
        /// showing it modally. The Edit action and the Findings control are set so
        /// SaveFindingForm_OnSaveFindingFormButtonClicked can tell this edit apart from other uses
        /// of the form.
        /// </summary>
        private void mnuEditFinding_Click(object sender, EventArgs e)
        {
            if (m_selectedFindingContent == null) { return; }

            ApplicationSpace.SaveFindingForm.Finding = ApplicationSpace.Workspace.GetFinding(m_selectedFindingContent.FindingId).Copy();
            ApplicationSpace.SaveFindingForm.FindingContent = m_selectedFindingContent.Copy();
            ApplicationSpace.SaveFindingForm.FindingActionEnum = GlobalDefinitions.FindingActionEnum.Edit;
            ApplicationSpace.SaveFindingForm.CurrentControl = GlobalDefinitions.ApplicationControls.Findings;

            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        /// <summary>
        /// Only asks for confirmation. The deletion itself runs in
        /// EvroRixMessageBox_OnMessageBoxButtonClicked when the answer is Yes. The prompt
        /// shows the content's name when a content is selected, otherwise the finding's name.
        /// </summary>
        private void mnuDeleteFinding_Click(object sender, EventArgs e)
        {
            if (m_selectedFinding == null && m_selectedFindingContent == null) { return; }

            string findingName = string.Empty;
            if(m_selectedFindingContent == null)
            {
                findingName = m_selectedFinding.Name;
            }
            else
            {
                findingName = m_selectedFindingContent.Name;
            }
            string questionStr = "Are you sure to delete this finding ( " + findingName + " )?";
            ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.DeleteFinding;
            ApplicationSpace.EvroRixMessageBox.Show(questionStr, "Delete Finding", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Copies the grid to the clipboard without headers. The next handler copies with header
        /// text.
        /// </summary>
        private void mnuCopy_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(treeGridViewFindings, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }

        private void mnuCopyWithHeader_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(treeGridViewFindings, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }
        /// <summary>
        /// Hands a copy of the selected content to the workspace and then pushes it to the other
        /// controls. The project model is rebuilt between those steps only when the project's main
        /// data source is MainData, so the push sees the rebuilt model.
        /// </summary>
        private void OpenFinding()
        {
            if (m_selectedFindingContent == null) { return; }

            ApplicationSpace.Workspace.FindingContent = m_selectedFindingContent.Copy();
            if(ApplicationSpace.Workspace.Project.MainDataSourceEnum == GlobalDefinitions.MainDataSourceEnum.MainData)
            {
                ApplicationSpace.Workspace.ReConstructProjectModel();
            }
            ApplicationSpace.Workspace.PushFindingToControls();
        }

        #region Datagridview Data Event(s)
        /// <summary>
        /// Header rows (RowIndex -1) and parent rows, whose FindingContentId is empty, open
        /// nothing. The cast needs the cell to hold a Guid, which is what UpdateControls stores for
        /// content rows.
        /// </summary>
        private void DataGridViewCellDoubleClicked(DataGridView dgv, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex >= 0)
            {
                DataGridViewCell fcIdDGVCell = dgv.Rows[e.RowIndex].Cells["FindingContentId"];
                if(fcIdDGVCell == null || fcIdDGVCell.Value == null || fcIdDGVCell.Value.ToString() == string.Empty)
                {
                    return;
                }
                OpenSelectedFindingContent((Guid)fcIdDGVCell.Value);
            }
        }
        /// <summary>
        /// Opens nothing if the content is missing or fails validation, so invalid (red) rows can't
        /// be opened. Otherwise it selects a copy and opens it.
        /// </summary>
        private void OpenSelectedFindingContent(Guid findingContentId)
        {
            FindingContent aFindingContent = ApplicationSpace.Workspace.GetFindingContent(findingContentId);
            if (aFindingContent == null || !aFindingContent.UpdateValidation.IsValid()) { return; }

            m_selectedFindingContent = aFindingContent.Copy();
            OpenFinding();
        }

        /// <summary>
        /// Right-click handler that resets the selection, fills the shared menu strip with the
        /// actions that apply to the picked row, and shows the menu. Any earlier selection is
        /// cleared before the checks, so an early return leaves nothing selected and the menu
        /// empty.
        /// </summary>
        private void DataGridViewCellMouseDown(DataGridView dgv, DataGridViewCellMouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right && e.RowIndex >= 0)
            {
                m_selectedFindingContent = null;
                m_selectedFinding = null;

                ApplicationSpace.EvroRixMenuStrip.Items.Clear();
			
                // Uses the row of the single selected cell, which is not read from e.RowIndex.
                // When several cells are selected, no items are added.
                if (dgv.SelectedCells.Count == 1)
                {
                    DataGridViewCell selectedCell = dgv.SelectedCells[0];
                    DataGridViewCell findingIdDGVCell = dgv.Rows[selectedCell.RowIndex].Cells["FindingId"];
                    DataGridViewCell findingContentIdDGVCell = dgv.Rows[selectedCell.RowIndex].Cells["FindingContentId"];

                    // Both key cells must have values. On a parent row FindingContentId is an
                    // empty string rather than null, so the row passes this check.
                    if (findingIdDGVCell == null || findingIdDGVCell.Value == null || 
                        findingContentIdDGVCell == null || findingContentIdDGVCell.Value == null) { return; }

                    DataGridViewCell valueDGVCell = dgv.Rows[selectedCell.RowIndex].Cells["Value"];

                    DataGridViewCell findingNameDGVCell = null;
                    // Accepts a name column called either Name or FindingName. This grid's column
                    // is FindingName.
                    if (dgv.Columns.Contains("Name"))
                    {
                        findingNameDGVCell = dgv.Rows[selectedCell.RowIndex].Cells["Name"];
                    }
                    else if(dgv.Columns.Contains("FindingName"))
                    {
                        findingNameDGVCell = dgv.Rows[selectedCell.RowIndex].Cells["FindingName"];
                    }

                    if(findingNameDGVCell == null) { return; }

                    Guid findingId = Guid.Empty;
                    Guid findingContentId = Guid.Empty;
                    // A finding id that can't be parsed stops everything here, so no menu items
                    // are added.
                    if (!Guid.TryParse(findingIdDGVCell.Value.ToString(), out findingId))
                    {
                        return;
                    }
                    m_selectedFinding = ApplicationSpace.Workspace.GetFinding(findingId);

                    // On a parent row the empty content id does not parse, so
                    // m_selectedFindingContent stays null, and a later delete removes the whole
                    // finding.
                    if (Guid.TryParse(findingContentIdDGVCell.Value.ToString(), out findingContentId))
                    {
                        m_selectedFindingContent = ApplicationSpace.Workspace.GetFindingContent(findingContentId);
                    }

                    if (m_selectedFinding == null) { return; }

                    // A cost-object finding with an empty Value cell is treated as a parent row,
                    // which offers only Delete.
                    if (m_selectedFinding.Type == GlobalDefinitions.FindingType.CostObjectFinding &&
                        (valueDGVCell.Value == null || string.IsNullOrEmpty(valueDGVCell.Value.ToString())))
                    {
                        // No Delete is offered while the application is in either transactional
                        // edit state.
                        if (ApplicationSpace.ApplicationState != GlobalDefinitions.ApplicationState.TransactionalEdit && 
                            ApplicationSpace.ApplicationState != GlobalDefinitions.ApplicationState.TransactionalFullEdit)
                        {
                            ToolStripMenuItem mnuOption = new ToolStripMenuItem("Delete");

                            // Without AppParameter there is nothing to check links against, so
                            // Delete is always enabled. With it, a content found among
                            // LinkedFindingContents (ids compared case-insensitively) gets a
                            // disabled item. The check is made only when a content is selected.
                            if (ApplicationSpace.AppParameter != null)
                            {
                                LinkedFindingContent linkedFC = null;
                                if (m_selectedFindingContent != null)
                                {
                                    linkedFC = ApplicationSpace.AppParameter.LinkedFindingContents.FirstOrDefault(x => x.LinkedFindingContentId.ToUpper() == m_selectedFindingContent.Id.ToString().ToUpper());
                                }
                                if (linkedFC == null)
                                {
                                    mnuOption.Click += mnuDeleteFinding_Click;
                                }
                                else
                                {
                                    mnuOption.Enabled = false;
                                    // The disabled item's tooltip names the cost object and the
                                    // linked item that block the delete.
                                    mnuOption.ToolTipText = "This finding can not be deleted because it is linked in: \n " + "Cost Object: " + linkedFC.LinkedCostObject + "\n "+ linkedFC.LinkedItemType +": " + linkedFC.LinkedItemName;
                                }
                            }
                            else
                            {
                                mnuOption.Click += mnuDeleteFinding_Click;
                            }
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuOption });
                        }
                    }
                    else
                    {
                        // Looks the content up by the finding id and the row's name text, not by
                        // the content id, and selects a copy of it.
                        FindingContent selectedFindingContent = ApplicationSpace.Workspace.GetFindingContent(((Guid)findingIdDGVCell.Value), findingNameDGVCell.Value.ToString());
                        if (selectedFindingContent == null) { return; }
                        
                        m_selectedFindingContent = selectedFindingContent.Copy();

                        // Open, Edit, Copy and Copy With Header are added only for contents that
                        // pass validation. Delete is offered even for invalid ones.
                        if(selectedFindingContent.UpdateValidation.IsValid())
                        {
                            ToolStripMenuItem mnuOpenItem = new ToolStripMenuItem("Open");
                            mnuOpenItem.Click += mnuOpenFinding_Click;
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuOpenItem });
                        }

                        // Edit and Delete need a licensed application. Unlike the parent-row
                        // branch, only TransactionalEdit hides Delete here.
                        if (ApplicationSpace.IsLicensed)
                        { 
                            if(selectedFindingContent.UpdateValidation.IsValid())
                            {
                                ToolStripMenuItem mnuEditItem = new ToolStripMenuItem("Edit");
                                mnuEditItem.Click += mnuEditFinding_Click;
                                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuEditItem });
                            }

                            if(ApplicationSpace.ApplicationState != GlobalDefinitions.ApplicationState.TransactionalEdit)
                            {
                                ToolStripMenuItem mnuDeleteItem = new ToolStripMenuItem("Delete");

                                if (ApplicationSpace.AppParameter != null)
                                {
                                    // Same link check as for parent rows. Here a content is always
                                    // selected, because the lookup above returned early otherwise.
                                    LinkedFindingContent linkedFC = ApplicationSpace.AppParameter.LinkedFindingContents.FirstOrDefault(x => x.LinkedFindingContentId.ToUpper() == m_selectedFindingContent.Id.ToString().ToUpper());
                                    if (linkedFC == null)
                                    {
                                        mnuDeleteItem.Click += mnuDeleteFinding_Click;
                                    }
                                    else
                                    {
                                        mnuDeleteItem.Enabled = false;
                                        mnuDeleteItem.ToolTipText = "This finding can not be deleted because it is linked in: \n " + "Cost Object: " + linkedFC.LinkedCostObject + "\n " + linkedFC.LinkedItemType + ": " + linkedFC.LinkedItemName;
                                    }
                                }
                                else
                                {
                                    mnuDeleteItem.Click += mnuDeleteFinding_Click;
                                }

                                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuDeleteItem });
                            }
                        }
                        if (selectedFindingContent.UpdateValidation.IsValid())
                        {
                            ToolStripMenuItem mnuCopyItem = new ToolStripMenuItem("Copy");
                            mnuCopyItem.Click += mnuCopy_Click;
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCopyItem });

                            ToolStripMenuItem mnuCopyWithHeaderItem = new ToolStripMenuItem("Copy With Header");
                            mnuCopyWithHeaderItem.Click += mnuCopyWithHeader_Click;
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCopyWithHeaderItem });

                        }
                    }
                }

                // The menu is always rebuilt, but this control shows it only when EvroRix is
                // the owning application.
                if(ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                {
                    // Places the menu at the cursor, converted to the grid's client coordinates.
                    Point relativeMousePosition = dgv.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(dgv, relativeMousePosition);
                }
            }
        }
        /// <summary>
        /// A new data format changes rounding and display, so the grid is rebuilt without a
        /// timestamp.
        /// </summary>
        private void ApplicationOptions_OnDataFormatChanged(object sender, EventArgs e)
        {
            UpdateControls(false);
        }

        public void treeGridViewFindings_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView dgv = sender as DataGridView;
            DataGridViewCellDoubleClicked(dgv, e);


        }

        /// <summary>
        /// Records this grid as the last highlighted one under "Findings" and applies the shared
        /// grid styles before building the context menu.
        /// </summary>
        public void treeGridViewFindings_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {
            GlobalDefinitions.SetLastHighlightedDGV("Findings", treeGridViewFindings);
            GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(ApplicationSpace.OpenFindingsUserControl, treeGridViewFindings);
            DataGridViewCellMouseDown(treeGridViewFindings, e);
        }
        #endregion

        /// <summary>
        /// Returns the top-level row whose FindingId matches, case-insensitively, and expands it
        /// only if it has children. An empty or unparsable id falls back to the first project
        /// finding. It returns null if the finding or a matching row can't be found. For a
        /// non-cost-object finding, the first of its content rows is returned.
        /// </summary>
        public TreeGridNode ExpandFindingNode(string findingIdStr)
        {
            Guid findingId = Guid.Empty;
            Guid.TryParse(findingIdStr, out findingId);
            Finding aFinding = null;

            if (findingId == Guid.Empty)
            {
                if (ApplicationSpace.Workspace.ProjectFindings.Count > 0)
                {
                    aFinding = ApplicationSpace.Workspace.ProjectFindings[0];
                    findingIdStr = aFinding.Id.ToString();
                }
            }
            else
            {
                aFinding = ApplicationSpace.Workspace.ProjectFindings.GetFinding(findingId);
            }
            if (aFinding == null) { return null; }
            int findingIdColIndex = treeGridViewFindings.Columns.IndexOf(FindingId);
            if (findingIdColIndex < 0) { return null; }

            foreach (TreeGridNode tgn in treeGridViewFindings.Nodes)
            {
                if (tgn.Cells[findingIdColIndex].Value.ToString().ToUpper() == findingIdStr.ToUpper())
                {
                    if (tgn.Nodes.Count > 0)
                    {
                        tgn.Expand();
                    }
                    return tgn;
                }
            }
            return null;
        }

        /// <summary>
        /// Selects and opens one content under a node from ExpandFindingNode. An empty node
        /// FindingContentId marks a parent row and a filled one marks a content row. With no
        /// content id given, a parent opens its first child and a content row opens itself. With an
        /// id given, a parent searches its children and a content row must match itself. If nothing
        /// matches, CurrentCell is set to null, and the given id is still passed to
        /// OpenSelectedFindingContent.
        /// </summary>
        public void OpenFindingContent(TreeGridNode node, string findingContentIdStr)
        {
            if (node == null) { return; }

            int fcIdColIndex = treeGridViewFindings.Columns.IndexOf(FindingContentId);
            int fcNameColIndex = treeGridViewFindings.Columns.IndexOf(FindingName);

            if (fcIdColIndex < 0 || fcNameColIndex < 0){return;}

            Guid findingContentId = Guid.Empty;
            Guid.TryParse(findingContentIdStr, out findingContentId);
            string findingContentIdInCol = node.Cells[fcIdColIndex].Value.ToString();
            DataGridViewCell selectedNameCell = null;
            if (findingContentId == Guid.Empty)
            {
                if (findingContentIdInCol == string.Empty)
                {
                    // Assumes the parent has at least one child, which UpdateControls ensures by
                    // skipping cost-object findings without contents.
                    selectedNameCell = node.Nodes[0].Cells[fcNameColIndex];
                    findingContentId = new Guid(node.Nodes[0].Cells[fcIdColIndex].Value.ToString());
                    findingContentIdStr = findingContentId.ToString();
                }
                else
                {
                    selectedNameCell = node.Cells[fcNameColIndex];
                    findingContentId = new Guid(node.Cells[fcIdColIndex].Value.ToString());
                    findingContentIdStr = findingContentId.ToString();
                }
            }
            else
            {
                if (findingContentIdInCol == string.Empty)
                {
                    TreeGridNode childTreeGridNode = node.Nodes.FirstOrDefault(x => x.Cells[fcIdColIndex].Value.ToString().ToUpper() == findingContentIdStr.ToUpper());
                    if (childTreeGridNode != null)
                    {
                        selectedNameCell = childTreeGridNode.Cells[fcNameColIndex];
                    }
                }
                else
                {
                    if (node.Cells[fcIdColIndex].Value.ToString().ToUpper() == findingContentIdStr.ToUpper())
                    {
                        selectedNameCell = node.Cells[fcNameColIndex];
                    }
                }
            }

            treeGridViewFindings.CurrentCell = selectedNameCell;
            OpenSelectedFindingContent(findingContentId);
        }

        #region CopyToClipboard
        /// <summary>
        /// Hands every key press to GlobalDefinitions.CtrlCPressed, which receives the grid.
        /// </summary>
        private void treeGridViewFindings_KeyDown(object sender, KeyEventArgs e)
        {
            // Check if Ctrl+C is pressed
            GlobalDefinitions.CtrlCPressed((DataGridView)sender);
        }

        #endregion
        #region Handle Select, DeSelect All columns
        /// <summary>
        /// Shows or hides every column except the two hidden key columns, so those keep their
        /// designer setting of invisible.
        /// </summary>
        private void ShowHideAllColumns(bool visible)
        {
            foreach (DataGridViewColumn col in treeGridViewFindings.Columns)
            {
                if (col.Name == "FindingId" || col.Name == "FindingContentId") { continue; }
                col.Visible = visible;
            }
        }
        #endregion

        #region Create And Handle Checkbox In The Header To Select/Deselect Rows
        /// <summary>
        /// Created when missing, again after a project closes, and added to the grid lazily from
        /// CellPainting.
        /// </summary>
        private void AddHeaderCheckBox()
        {
            if (_headerCheckBox != null) { return; }

            _headerCheckBox = new CheckBox();
            _headerCheckBox.Name = "checkBoxToggleTreeNode";
            _headerCheckBox.Size = new Size(15, 15);
            _headerCheckBox.MouseClick += _headerCheckBox_MouseClick;

            treeGridViewFindings.Controls.Add(_headerCheckBox);
        }

        /// <summary>
        /// Reads the checkbox's current Checked state. Checked expands every top-level row that has
        /// children, and unchecked collapses them. The wait cursor covers the loop.
        /// </summary>
        private void _headerCheckBox_MouseClick(object sender, MouseEventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;

            if (_headerCheckBox.Checked)
            {
                foreach (TreeGridNode tgn in treeGridViewFindings.Nodes)
                {
                    if (tgn.Nodes.Count > 0)
                    {
                        treeGridViewFindings.ExpandNode(tgn);
                    }
                }
            }
            else
            {
                foreach (TreeGridNode tgn in treeGridViewFindings.Nodes)
                {
                    if (tgn.Nodes.Count > 0)
                    {
                        treeGridViewFindings.CollapseNode(tgn);
                    }
                }
            }

            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Puts the checkbox at 70% across the header cell's free width and centres it vertically,
        /// 2 pixels lower. For a 97×30 header and a 15×15 box: X = left + (int)(82 × 0.7) = left +
        /// 57, and Y = top + 15 / 2 + 2 = top + 9.
        /// </summary>
        private void ResetHeaderCheckBoxLocation(int ColumnIndex, int RowIndex)
        {
            //Get the column header cell bounds
            Rectangle rect = treeGridViewFindings.GetCellDisplayRectangle(ColumnIndex, RowIndex, true);

            Point oPoint = new Point();
            oPoint.X = rect.Location.X + (int)((rect.Width - _headerCheckBox.Width) * 0.7);
            oPoint.Y = rect.Location.Y + (rect.Height - _headerCheckBox.Height) / 2 + 2;

            _headerCheckBox.Location = oPoint;

        }

        #endregion

        /// <summary>
        /// Data cells are painted without the default border, and a 1-pixel rectangle is drawn
        /// around the cell bounds instead. Setting Handled stops the grid from painting these cells
        /// again.
        /// </summary>
        private void treeGridViewFindings_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0)
            {
                Color gridLineColor = ColorTranslator.FromHtml("#DADCDD");

                e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.ContentBackground | DataGridViewPaintParts.ContentForeground |
                    DataGridViewPaintParts.ErrorIcon | DataGridViewPaintParts.Focus | DataGridViewPaintParts.SelectionBackground);

                using (Pen pen = new Pen(gridLineColor, 1.0f))
                {
                    Rectangle rect = e.CellBounds;
                    e.Graphics.DrawRectangle(pen, rect);
                }

                e.Handled = true;
            }

            // Runs on every paint of the first column's header, so the checkbox is created once
            // and then follows column resizing and scrolling. It appears only while batch finding
            // creation is enabled.
            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation && e.RowIndex == -1 && e.ColumnIndex == 0)
            {
                AddHeaderCheckBox();
                ResetHeaderCheckBoxLocation(e.ColumnIndex, e.RowIndex);
            }
        }

        #region DataGridView Private Method(s)
        /// <summary>
        /// Applies the data format again after a header click.
        /// </summary>
        private void treeGridViewFindings_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(treeGridViewFindings, ApplicationSpace.ApplicationOptions.Decimal);
        }

        /// <summary>
        /// Only invalid contents get a tooltip, and it lists their validation error messages.
        /// Header cells and parent rows with an empty content id are ignored.
        /// </summary>
        private void treeGridViewFindings_CellMouseEnter(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0 || e.ColumnIndex < 0) { return; }

            DataGridView dgv = sender as DataGridView;
            DataGridViewCell findingContentIdDGVCell = dgv.Rows[e.RowIndex].Cells["FindingContentId"];
            if(findingContentIdDGVCell == null || findingContentIdDGVCell.Value == null || findingContentIdDGVCell.Value.ToString() == string.Empty)
            {
                return;
            }
            FindingContent findingContent = ApplicationSpace.Workspace.GetFindingContent((Guid)findingContentIdDGVCell.Value);
            if(findingContent == null) { return; }

            if (!findingContent.UpdateValidation.IsValid())
            {
                CreateToolTip(dgv, findingContent.UpdateValidation.GetErrorMessages());
            }
        }
        /// <summary>
        /// Removes the tooltip created on enter, so each cell entry starts without one.
        /// </summary>
        private void treeGridViewFindings_CellMouseLeave(object sender, DataGridViewCellEventArgs e)
        {
            ReleaseToolTip();
        }
        /// <summary>
        /// Builds a new ToolTip on the whole grid with a 10 second (10000 ms) display time. An
        /// empty message creates nothing.
        /// </summary>
        private void CreateToolTip(DataGridView dgv, string toolTipText)
        {
            if (dgv == null || string.IsNullOrEmpty(toolTipText)) { return; }

            m_toolTip = new ToolTip();
            m_toolTip.AutoPopDelay = 10000;
            m_toolTip.SetToolTip(dgv, toolTipText);
        }
        private void ReleaseToolTip()
        {
            if (m_toolTip != null)
            {
                m_toolTip.Dispose();
                m_toolTip = null;
            }
        }

        #endregion

        /// <summary>
        /// Disposes designer components when called from Dispose(), then the base control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer setup. The order of Columns.AddRange must match the argument order of Nodes.Add
        /// in UpdateControls, because rows are filled by position. FindingId and FindingContentId
        /// are hidden and not sortable.
        /// </summary>
        private void InitializeComponent()
        {
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            this.treeGridViewFindings = new TreeGridView();
            this.Row = new TreeGridColumn();
            this.FindingName = new DataGridViewTextBoxColumn();
            this.Value = new DataGridViewTextBoxColumn();
            this.Method = new DataGridViewTextBoxColumn();
            this.Type = new DataGridViewTextBoxColumn();
            this.Equation = new DataGridViewTextBoxColumn();
            this.RSqaure = new DataGridViewTextBoxColumn();
            this.StandardErrorDeviation = new DataGridViewTextBoxColumn();
            this.Description = new DataGridViewTextBoxColumn();
            this.FindingId = new DataGridViewTextBoxColumn();
            this.FindingContentId = new DataGridViewTextBoxColumn();
            ((ISupportInitialize)(this.treeGridViewFindings)).BeginInit();
            this.SuspendLayout();
            // 
            // treeGridViewFindings
            // 
            this.treeGridViewFindings.AllowUserToAddRows = false;
            this.treeGridViewFindings.AllowUserToDeleteRows = false;
            this.treeGridViewFindings.AllowUserToResizeRows = false;
            this.treeGridViewFindings.BorderStyle = BorderStyle.None;
            this.treeGridViewFindings.CellBorderStyle = DataGridViewCellBorderStyle.None;
            this.treeGridViewFindings.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = Color.FromArgb(234, 242, 251);
            dataGridViewCellStyle1.Font = new Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.True;
            this.treeGridViewFindings.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.treeGridViewFindings.ColumnHeadersHeight = 30;
            this.treeGridViewFindings.Columns.AddRange(new DataGridViewColumn[] {
            this.Row,
            this.FindingName,
            this.Value,
            this.Method,
            this.Type,
            this.Equation,
            this.RSqaure,
            this.StandardErrorDeviation,
            this.Description,
            this.FindingId,
            this.FindingContentId});
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleRight;
            dataGridViewCellStyle2.BackColor = SystemColors.Window;
            dataGridViewCellStyle2.Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.False;
            this.treeGridViewFindings.DefaultCellStyle = dataGridViewCellStyle2;
            this.treeGridViewFindings.Dock = DockStyle.Fill;
            this.treeGridViewFindings.EditMode = DataGridViewEditMode.EditProgrammatically;
            this.treeGridViewFindings.EnableHeadersVisualStyles = false;
            this.treeGridViewFindings.ImageList = null;
            this.treeGridViewFindings.Location = new Point(0, 0);
            this.treeGridViewFindings.Name = "treeGridViewFindings";
            this.treeGridViewFindings.ReadOnly = true;
            this.treeGridViewFindings.RowHeadersVisible = false;
            this.treeGridViewFindings.SelectionMode = DataGridViewSelectionMode.CellSelect;
            this.treeGridViewFindings.ShowCellToolTips = false;
            this.treeGridViewFindings.ShowLines = false;
            this.treeGridViewFindings.Size = new Size(876, 443);
            this.treeGridViewFindings.TabIndex = 1;
            this.treeGridViewFindings.TabStop = false;
            this.treeGridViewFindings.CellDoubleClick += new DataGridViewCellEventHandler(this.treeGridViewFindings_CellDoubleClick);
            this.treeGridViewFindings.CellMouseDown += new DataGridViewCellMouseEventHandler(this.treeGridViewFindings_CellMouseDown);
            this.treeGridViewFindings.CellMouseEnter += new DataGridViewCellEventHandler(this.treeGridViewFindings_CellMouseEnter);
            this.treeGridViewFindings.CellMouseLeave += new DataGridViewCellEventHandler(this.treeGridViewFindings_CellMouseLeave);
            this.treeGridViewFindings.CellPainting += new DataGridViewCellPaintingEventHandler(this.treeGridViewFindings_CellPainting);
            this.treeGridViewFindings.ColumnHeaderMouseClick += new DataGridViewCellMouseEventHandler(this.treeGridViewFindings_ColumnHeaderMouseClick);
            this.treeGridViewFindings.KeyDown += new KeyEventHandler(this.treeGridViewFindings_KeyDown);
            // 
            // Row
            // 
            dataGridViewCellStyle3.WrapMode = DataGridViewTriState.False;
            this.Row.DefaultCellStyle = dataGridViewCellStyle3;
            this.Row.DefaultNodeImage = null;
            this.Row.HeaderText = "Row";
            this.Row.Name = "Row";
            this.Row.ReadOnly = true;
            this.Row.Resizable = DataGridViewTriState.True;
            this.Row.Width = 97;
            // 
            // FindingName
            // 
            this.FindingName.HeaderText = "Name";
            this.FindingName.Name = "FindingName";
            this.FindingName.ReadOnly = true;
            this.FindingName.Width = 97;
            // 
            // Value
            // 
            this.Value.HeaderText = "Value";
            this.Value.Name = "Value";
            this.Value.ReadOnly = true;
            this.Value.Width = 97;
            // 
            // Method
            // 
            this.Method.HeaderText = "Method";
            this.Method.Name = "Method";
            this.Method.ReadOnly = true;
            this.Method.Width = 97;
            // 
            // Type
            // 
            this.Type.HeaderText = "Type";
            this.Type.Name = "Type";
            this.Type.ReadOnly = true;
            this.Type.Width = 96;
            // 
            // Equation
            // 
            this.Equation.HeaderText = "Equation";
            this.Equation.Name = "Equation";
            this.Equation.ReadOnly = true;
            this.Equation.Width = 97;
            // 
            // RSqaure
            // 
            this.RSqaure.HeaderText = "R^2";
            this.RSqaure.Name = "RSqaure";
            this.RSqaure.ReadOnly = true;
            this.RSqaure.Width = 97;
            // 
            // StandardErrorDeviation
            // 
            this.StandardErrorDeviation.HeaderText = "StandardError/Deviation";
            this.StandardErrorDeviation.Name = "StandardErrorDeviation";
            this.StandardErrorDeviation.ReadOnly = true;
            this.StandardErrorDeviation.Width = 97;
            // 
            // Description
            // 
            this.Description.HeaderText = "Description";
            this.Description.Name = "Description";
            this.Description.ReadOnly = true;
            this.Description.Width = 97;
            // 
            // FindingId
            // 
            this.FindingId.HeaderText = "FindingId";
            this.FindingId.Name = "FindingId";
            this.FindingId.ReadOnly = true;
            this.FindingId.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.FindingId.Visible = false;
            // 
            // FindingContentId
            // 
            this.FindingContentId.HeaderText = "FindingContentId";
            this.FindingContentId.Name = "FindingContentId";
            this.FindingContentId.ReadOnly = true;
            this.FindingContentId.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.FindingContentId.Visible = false;
            // 
            // OpenFindingsUserControl
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = SystemColors.Control;
            this.Controls.Add(this.treeGridViewFindings);
            this.Name = "OpenFindingsUserControl";
            this.Size = new Size(876, 443);
            ((ISupportInitialize)(this.treeGridViewFindings)).EndInit();
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Nested delegate type with the standard sender and EventArgs signature.
        /// </summary>
        public delegate void AddFindingEquationEventHandler(object sender, EventArgs e); // Delegate of event handler
    }
}
