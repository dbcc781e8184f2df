/*
 * Shows a multiple-regression fit's equation, takes one value per checked independent variable,
 * and shows the dependent value that the workspace's MultiCurveFitEngine computes from them. The
 * IndependentVariableDataTable setter is the hub: the constructor, SetDefaultValues and
 * SetEquationText all pass through it, and it ends in CalculateDependent, as do cell edits,
 * clearing and pushing a finding's values. CreateFinding builds a FindingContent from the single
 * dependent row and opens the shared SaveFindingForm. That form's click event either adds the
 * content or, for a replace, asks through EvroRixMessageBox, and a Yes answer in
 * MessageBoxButtonClicked swaps the last pushed content for the one kept in m_newFindingContent.
 * The save form and message box are shared with other controls, so each handler first checks that
 * the pending action belongs to this finder.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// Result pane of the multi-curve finder: the fitted equation, a table where a value is
    /// given for each independent variable (taken from the selected row of the main grid), and
    /// the dependent value the equation gives for them. A "MultiCurve Fit" finding is made from
    /// the dependent value.
    /// </summary>
    public class MultiCurveChartUserControl : EvroRixBaseControl
    {
        /// <summary>
        /// CalculateDependent takes the dependent variable's name from the part of this label's
        /// text before the first '='.
        /// </summary>
        private readonly Label m_equationLabel = new Label { Dock = DockStyle.Top, AutoSize = false, Height = 40 };
        /// <summary>
        /// Only the Value column can be edited here, because the setter makes the Name column
        /// read-only once the rows are built.
        /// </summary>
        private readonly DataGridView m_independentDataGridView = new DataGridView
        {
            Dock = DockStyle.Fill, AllowUserToAddRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        };
        /// <summary>
        /// Has no user-added rows, so it holds either no row or exactly the one row that
        /// CalculateDependent adds.
        /// </summary>
        private readonly DataGridView m_dependentDataGridView = new DataGridView
        {
            Name = "dataGridViewMultiCurveDependent", Dock = DockStyle.Bottom, Height = 60, ReadOnly = true, AllowUserToAddRows = false,
            RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        };
        /// <summary>
        /// Null until the setter first runs; each set replaces it with a new table rather than
        /// editing it in place.
        /// </summary>
        private DataTable m_independentVariableDataTable;
        /// <summary>
        /// Content built by the last CreateFinding, kept so that a confirmed replace in
        /// MessageBoxButtonClicked can add it under the replaced content's Id.
        /// </summary>
        private FindingContent m_newFindingContent;

        public MultiCurveChartUserControl()
        {
            // Docking is applied in reverse order of the Controls collection, so the fill grid is
            // added first to be docked last and take only the space that the bottom grid and top
            // label leave.
            Controls.Add(m_independentDataGridView);
            Controls.Add(m_dependentDataGridView);
            Controls.Add(m_equationLabel);
            ContextMenuStrip menu = new ContextMenuStrip();
            // The menu sits on the dependent grid only, since a finding is made from the dependent
            // value.
            menu.Items.Add("Create Finding", null, (sender, e) => CreateFinding());
            m_dependentDataGridView.ContextMenuStrip = menu;
            // Records this grid as the last highlighted one for the "MultiCurve Finder" page,
            // which RibbonBarHomeTabFindingGroupOptionsChanged checks before creating a finding
            // from the ribbon.
            m_dependentDataGridView.CellMouseDown += (sender, e) => GlobalDefinitions.SetLastHighlightedDGV("MultiCurve Finder", m_dependentDataGridView);
            m_independentDataGridView.CellEndEdit += (sender, e) => CalculateDependent();
            ApplicationSpace.SaveFindingForm.OnSaveFindingFormButtonClicked += SaveFindingForm_OnSaveFindingFormButtonClicked;
            // Runs the setter with null, so the first table takes every value from the selected
            // row of the main grid.
            SetDefaultValues();
        }

        public DataGridView GetDependentVariableDataGridView()
        {
            return m_dependentDataGridView;
        }

        /// <summary>
        /// Name and Value of each checked independent variable. Setting it (also to itself)
        /// rebuilds the rows for the variables checked now, keeping the values given.
        /// </summary>
        public DataTable IndependentVariableDataTable
        {
            get { return m_independentVariableDataTable; }
            set
            {
                // A new table is built on every set, and typing Value as double lets
                // CalculateDependent treat a DBNull value as missing. Example: if A and B are
                // checked and the old table has A = 3, then A keeps 3 and B takes the selected
                // row's value or DBNull.
                DataTable table = new DataTable();
                table.Columns.Add("Name", typeof(string));
                table.Columns.Add("Value", typeof(double));
                foreach (string name in GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder"))
                {
                    // Old values are matched by name, so a variable that is no longer in the check
                    // list is dropped along with its value.
                    DataRow old = value == null ? null : value.AsEnumerable().FirstOrDefault(r => r["Name"].ToString() == name);
                    // Only a variable that is new to the table takes its value from the selected
                    // row of the main grid.
                    table.Rows.Add(name, old == null ? SelectedRowValue(name) : old["Value"]);
                }
                // Set after the rows are filled; this is what leaves only the Value cells editable
                // in the grid.
                table.Columns["Name"].ReadOnly = true;
                m_independentVariableDataTable = table;
                m_independentDataGridView.DataSource = table;
                CalculateDependent();
            }
        }

        public void SetDefaultValues()
        {
            m_equationLabel.Text = "";
            // With no old table, every value is looked up again from the selected row.
            IndependentVariableDataTable = null;
        }

        public void ClearControls()
        {
            SetDefaultValues();
        }

        public void ClearIndpendentVariableValueColumns()
        {
            if (m_independentVariableDataTable != null)
            {
                foreach (DataRow row in m_independentVariableDataTable.Rows)
                {
                    // DBNull makes the all-double test in CalculateDependent fail, so the
                    // dependent grid is emptied.
                    row["Value"] = DBNull.Value;
                }
            }
            CalculateDependent();
        }

        public void SetEquationText(string equation)
        {
            m_equationLabel.Text = equation;
            // Assigning the table to itself rebuilds it for the variables checked now, keeps the
            // values already given, and recomputes under the new equation.
            IndependentVariableDataTable = m_independentVariableDataTable;
        }

        /// <summary>Shows a new fit: its equation, and the dependent value for the values given.</summary>
        public void MakeChart(string equation, string dependent, List<string> independents, Accord.Statistics.Analysis.MultipleLinearRegressionAnalysis analysis)
        {
            // Only the equation text is used here; CalculateDependent reads the fit from the
            // engine itself each time it runs.
            SetEquationText(equation);
        }

        public void DecimalOptionChanged()
        {
            GlobalDefinitions.ApplyDataFormat(m_independentDataGridView, ApplicationSpace.ApplicationOptions.Decimal);
            GlobalDefinitions.ApplyDataFormat(m_dependentDataGridView, ApplicationSpace.ApplicationOptions.Decimal);
        }

        /// <summary>A multi-curve finding is being added: the pane shows its values.</summary>
        public void AddFinding()
        {
            PushFindingToDataGridControls();
        }

        /// <summary>Puts the independent values of the workspace's finding into the table.</summary>
        public void PushFindingToDataGridControls()
        {
            FindingContent content = ApplicationSpace.Workspace.FindingContent;
            // Does nothing without a finding, or before the table has been built.
            if (content == null || m_independentVariableDataTable == null)
            {
                return;
            }
            // Names and values are paired by index up to the shorter list; a name with no matching
            // row is skipped.
            for (int i = 0; i < content.Correlation.SelectedItemNames.Count && i < content.Correlation.SelectedItemValues.Count; i++)
            {
                foreach (DataRow row in m_independentVariableDataTable.Rows)
                {
                    if (row["Name"].ToString() == content.Correlation.SelectedItemNames[i])
                    {
                        row["Value"] = content.Correlation.SelectedItemValues[i];
                    }
                }
            }
            CalculateDependent();
        }

        /// <summary>
        /// Gives a multi-curve finding saved without an equation its equation: the finding's rows
        /// are fitted again and a finding with the equation is added, which the workspace then
        /// takes the equation from.
        /// </summary>
        public void AddFindingEquation(object sender, MyEventArgs e)
        {
            FindingContent content = e.MyDataStruct.FindingContent;
            // Only multi-curve fit findings get an equation here.
            if (content == null || content.Method != GlobalDefinitions.FindingMethodDict["MultiCurveFit"])
            {
                return;
            }
            Finding finding = ApplicationSpace.Workspace.GetFinding(content.FindingId);
            // Refits the engine on the finding's saved grid data, so that UpdateEquation reads
            // this finding's fit and not the last one shown.
            ApplicationSpace.Workspace.MultiCurveFitEngine.Calculate(finding.DataGridDataTable, content.ColumnName, content.Correlation.SelectedItemNames);
            Finding newFinding = new Finding();
            // The copy gets a fresh Id and is tied to a new Finding, so the original content is
            // left unchanged.
            FindingContent newContent = content.Copy();
            newContent.Id = Guid.NewGuid();
            newContent.FindingId = newFinding.Id;
            ApplicationSpace.Workspace.MultiCurveFitEngine.UpdateEquation(newContent, content.ColumnName, content.Correlation.SelectedItemNames);
            ApplicationSpace.Workspace.AddFindingContent(newFinding, newContent);
        }

        public void OnPostAddFindingEquation()
        {
            ClearControls();
        }

        public void RibbonBarHomeTabFindingGroupOptionsChanged()
        {
            if (!ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked)
            {
                return;
            }
            // The active dock page's unique name is the key of the last-highlighted-grid
            // dictionary.
            string activePageName = ApplicationSpace.MainForm.GetKryptonDockableWorkspace().ActivePage.UniqueName;
            DataGridView last;
            // A ribbon click creates a finding only when this dependent grid was the last one
            // clicked on the active page.
            if (ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.TryGetValue(activePageName, out last) && last == m_dependentDataGridView)
            {
                CreateFinding();
            }
        }

        public void MessageBoxButtonClicked(object sender, EventArgs e)
        {
            // The three tests make sure the Yes answer belongs to this control's replace request,
            // since the message box and save form are shared.
            if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.ReplaceMultiCurveFinding &&
                ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes &&
                ApplicationSpace.SaveFindingForm.CurrentControl == GlobalDefinitions.ApplicationControls.MultiCurveFinder)
            {
                // The new content takes the Id of the content it replaces before that content is
                // removed, then is added under the finding its FindingId names.
                m_newFindingContent.Id = ApplicationSpace.Workspace.LastPushedFindingContent.Id;
                ApplicationSpace.Workspace.ProjectFindings.RemoveFindingContent(ApplicationSpace.Workspace.LastPushedFindingContent);
                ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.Workspace.GetFinding(m_newFindingContent.FindingId), m_newFindingContent);
            }
        }

        private static object SelectedRowValue(string name)
        {
            DataTable table = ApplicationSpace.Workspace.DataGridDataTable;
            Guid rowId = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId;
            // Rows.Find needs a primary key, so any missing table, row id or key gives no row; a
            // missing row or column yields DBNull.
            DataRow row = table == null || rowId == Guid.Empty || table.PrimaryKey.Length == 0 ? null : table.Rows.Find(rowId);
            return row == null || !table.Columns.Contains(name) ? DBNull.Value : row[name];
        }

        /// <summary>The dependent value of the fit for the given independent values; empty while one is missing.</summary>
        private void CalculateDependent()
        {
            // A fresh empty table is bound even when no value can be computed, which clears the
            // previous result.
            DataTable dependent = new DataTable();
            dependent.Columns.Add("Dependent Variable", typeof(string));
            dependent.Columns.Add("Value", typeof(double));
            MultiCurveFitEngine engine = ApplicationSpace.Workspace == null ? null : ApplicationSpace.Workspace.MultiCurveFitEngine;
            // The fit must exist and every Value must be a double; one DBNull leaves the table
            // empty.
            if (engine != null && engine.MLRA != null && m_independentVariableDataTable != null &&
                m_independentVariableDataTable.Rows.Count > 0 && m_independentVariableDataTable.AsEnumerable().All(r => r["Value"] is double))
            {
                // Names become dictionary keys, so they must be distinct.
                Dictionary<string, double> pair = m_independentVariableDataTable.AsEnumerable().ToDictionary(r => r["Name"].ToString(), r => (double)r["Value"]);
                // Example: the label "Price = 2.1*A + 0.5*B" gives the name "Price"; an empty
                // label gives an empty name.
                string name = m_equationLabel.Text.Split('=')[0].Trim();
                dependent.Rows.Add(name, engine.GetEquationValue(pair, m_independentVariableDataTable));
            }
            m_dependentDataGridView.DataSource = dependent;
        }

        private void CreateFinding()
        {
            // Exactly one row means a dependent value was computed from a full set of independent
            // values.
            if (m_dependentDataGridView.Rows.Count != 1)
            {
                return;
            }
            MultiCurveFitEngine engine = ApplicationSpace.Workspace.MultiCurveFitEngine;
            string dependent = m_dependentDataGridView.Rows[0].Cells[0].Value.ToString();
            Finding finding = new Finding();
            // A finding id already set in the ribbon options makes the new content join that
            // finding instead of a new one.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId != Guid.Empty)
            {
                finding.Id = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId;
            }
            FindingContent content = new FindingContent(finding.Id);
            content.Name = "MultiCurve Fit - " + dependent;
            content.ColumnName = dependent;
            content.Method = GlobalDefinitions.FindingMethodDict["MultiCurveFit"];
            content.Type = Trendline.TrendLineType.Manual.ToString();
            content.Value = (double)m_dependentDataGridView.Rows[0].Cells[1].Value;
            content.RSquare = engine.MLRA.RSquared;
            content.StdEOrStdD = engine.MLRA.StandardError;
            content.Correlation.SelectedItemNames = m_independentVariableDataTable.AsEnumerable().Select(r => r["Name"].ToString()).ToList();
            // Every Value is a double here, because the single dependent row exists only when all
            // values passed that test.
            content.Correlation.SelectedItemValues = m_independentVariableDataTable.AsEnumerable().Select(r => (double)r["Value"]).ToList();

            // Kept so that a replace confirmed later in MessageBoxButtonClicked can use it.
            m_newFindingContent = content;
            ApplicationSpace.SaveFindingForm.Finding = finding;
            ApplicationSpace.SaveFindingForm.FindingContent = content;
            // The workspace decides whether the save form replaces an existing finding or creates
            // a new one.
            ApplicationSpace.SaveFindingForm.FindingActionEnum = ApplicationSpace.Workspace.IsReplacingFinding() ? GlobalDefinitions.FindingActionEnum.Replace : GlobalDefinitions.FindingActionEnum.Create;
            ApplicationSpace.SaveFindingForm.CurrentControl = GlobalDefinitions.ApplicationControls.MultiCurveFinder;
            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        private void SaveFindingForm_OnSaveFindingFormButtonClicked(object sender, EventArgs e)
        {
            // Ignores cancels and any click made on behalf of another control.
            if (ApplicationSpace.SaveFindingForm.DialogResult != DialogResult.OK ||
                ApplicationSpace.SaveFindingForm.CurrentControl != GlobalDefinitions.ApplicationControls.MultiCurveFinder)
            {
                return;
            }
            if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Create)
            {
                ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.SaveFindingForm.Finding, ApplicationSpace.SaveFindingForm.FindingContent);
            }
            else if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Replace)
            {
                // The action is set before the box is shown, so that MessageBoxButtonClicked can
                // recognise the answer as this replace.
                ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.ReplaceMultiCurveFinding;
                ApplicationSpace.EvroRixMessageBox.Show("Are you sure to replace the current finding?", "Replace Finding", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            }
        }
    }
}
