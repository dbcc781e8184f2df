/*
 * Fits the workspace's selected column, taken as y, against each checked independent column, taken
 * as x, and turns a chosen fit into a curve finding. Workspace and option events call
 * UpdateContext, which refills the checked list and then Recalculate. Recalculate fits each
 * checked column once, caches that TrendLineClass by column name, and writes one grid row per
 * visible type. Selecting a grid row redraws the chart from the cache. CreateFinding fills a
 * FindingContent and opens the shared save form. The form's button event either adds the content
 * or, for a replace, asks the shared message box, and a Yes answer swaps the content in. Because
 * one cached object serves every type of its column, TrendLineType is set before each read of its
 * coefficients, equation or values.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using Trendline;

namespace EvroRix
{
    /// <summary>
    /// Curve finder: fits the trend lines of the selected column (dependent) against each
    /// checked numeric column (independent), lists each fit with its equation, R² and standard
    /// error, charts the chosen row's data with its curve, and makes a "Curve Fit" finding of a
    /// row, evaluated at the x value typed in.
    /// </summary>
    public class CurveFinderUserControl : EvroRixBaseControl
    {
        /// <summary>
        /// Check states are written back to ColumnCheckedStateInFindersDict by
        /// IndependentList_ItemCheck, and read from it again by UpdateContext.
        /// </summary>
        private readonly CheckedListBox m_independentList = new CheckedListBox { Dock = DockStyle.Fill, CheckOnClick = true };
        /// <summary>
        /// The text is read only by CreateFinding, through double.TryParse, and is set when a curve
        /// finding is pushed.
        /// </summary>
        private readonly TextBox m_xValueTextBox = new TextBox { Dock = DockStyle.Top };
        private readonly DataGridView m_statisticsDataGridView = new DataGridView
        {
            Name = "dataGridViewCurveFinderStatistics", Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false,
            SelectionMode = DataGridViewSelectionMode.FullRowSelect, MultiSelect = false, RowHeadersVisible = false,
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        };
        private readonly MyChartUserControl m_chart = new MyChartUserControl { Dock = DockStyle.Fill };
        /// <summary>
        /// Filled only by Recalculate and read by DrawSelected and CreateFinding. A key exists only
        /// for a checked column whose fit returned a result.
        /// </summary>
        private readonly Dictionary<string, TrendLineClass> m_trendlines = new Dictionary<string, TrendLineClass>();
        /// <summary>
        /// True while code clears or refills the list, so ItemCheck ignores checks that come from
        /// Items.Add rather than from the user.
        /// </summary>
        private bool m_filling;
        /// <summary>
        /// Held from CreateFinding until the message box answer, because the replace path needs the
        /// content built before the dialog.
        /// </summary>
        private FindingContent m_newFindingContent;

        public CurveFinderUserControl()
        {
            // Panel1 is fixed, so resizing the control only resizes the chart and grid side.
            SplitContainer outer = new SplitContainer { Dock = DockStyle.Fill, FixedPanel = FixedPanel.Panel1 };
            SplitContainer right = new SplitContainer { Dock = DockStyle.Fill, Orientation = Orientation.Horizontal };
            Panel left = new Panel { Dock = DockStyle.Fill };
            // Controls added later dock outermost. Top to bottom the order is therefore the "x
            // value" label, the text box, the "Independent variables" label, and then the list
            // filling the rest.
            left.Controls.Add(m_independentList);
            left.Controls.Add(new Label { Text = "Independent variables", Dock = DockStyle.Top });
            left.Controls.Add(m_xValueTextBox);
            left.Controls.Add(new Label { Text = "x value of a finding", Dock = DockStyle.Top });
            outer.Panel1.Controls.Add(left);
            right.Panel1.Controls.Add(m_chart);
            right.Panel2.Controls.Add(m_statisticsDataGridView);
            outer.Panel2.Controls.Add(right);
            Controls.Add(outer);

            ContextMenuStrip menu = new ContextMenuStrip();
            menu.Items.Add("Create Finding", null, (sender, e) => CreateFinding());
            // Copies the statistics grid without its header text.
            menu.Items.Add("Copy", null, (sender, e) => GlobalDefinitions.CopyDataGridViewToClipboard(m_statisticsDataGridView, DataGridViewClipboardCopyMode.EnableWithoutHeaderText));
            m_statisticsDataGridView.ContextMenuStrip = menu;
            // Redraws the chart for the new selection. Rebinding the grid in Recalculate can also
            // fire this, and Recalculate then draws once more.
            m_statisticsDataGridView.SelectionChanged += (sender, e) => DrawSelected();
            // Records this grid as the last one used under "Curve Finder"; the finding-group
            // handler checks that record before creating a finding.
            m_statisticsDataGridView.CellMouseDown += (sender, e) => GlobalDefinitions.SetLastHighlightedDGV("Curve Finder", m_statisticsDataGridView);
            m_independentList.ItemCheck += IndependentList_ItemCheck;

            // Changes to the options, the data source and the data format all lead to a full
            // refill of the list and a refit.
            ApplicationSpace.Workspace.OnRibbonBarHomeTabOptionsChanged += (sender, e) => UpdateContext();
            ApplicationSpace.Workspace.OnDataGridViewDataSourceChanged += (sender, e) => UpdateContext();
            ApplicationSpace.Workspace.OnRibbonBarHomeTabFindingGroupOptionsChanged += Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged;
            ApplicationSpace.Workspace.OnPushFindingToControls += Workspace_OnPushFindingToControls;
            ApplicationSpace.SaveFindingForm.OnSaveFindingFormButtonClicked += SaveFindingForm_OnSaveFindingFormButtonClicked;
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked += EvroRixMessageBox_OnMessageBoxButtonClicked;
            ApplicationSpace.ApplicationOptions.OnDataFormatChanged += (sender, e) => UpdateContext();
            // Runs after the subscriptions, so the control starts with an empty list, grid and
            // chart.
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            // Guards the clear, so removing items writes nothing back to the shared check states.
            m_filling = true;
            m_independentList.Items.Clear();
            m_filling = false;
            m_xValueTextBox.Text = "";
            m_trendlines.Clear();
            m_statisticsDataGridView.DataSource = null;
            GlobalDefinitions.ClearChart(m_chart.GetChart(), 0);
        }

        public DataGridView GetStatisticsDataGridView()
        {
            return m_statisticsDataGridView;
        }

        /// <summary>This finder makes the equations of its curve findings itself.</summary>
        public CurveFinderUserControl GetCurveEquationCurveUserControl()
        {
            return this;
        }

        /// <summary>
        /// Gives a curve finding saved without an equation its equation: the finding's own rows
        /// are fitted again and a finding with the equation is added, which the workspace then
        /// takes the equation from.
        /// </summary>
        public void AddFindingEquation(object sender, MyEventArgs e)
        {
            FindingContent content = e.MyDataStruct.FindingContent;
            // Only CurveFit findings are handled; any other content, or none, is left alone.
            if (content == null || content.Method != GlobalDefinitions.FindingMethodDict["CurveFit"])
            {
                return;
            }
            Finding finding = ApplicationSpace.Workspace.GetFinding(content.FindingId);
            // Refits the data stored with the finding itself, not the workspace table, so the
            // equation matches the rows the finding was made from.
            TrendLineClass trendline = Fit(finding.DataGridDataTable, content.Correlation.XAxisName, content.Correlation.YAxisName);
            if (trendline == null)
            {
                return;
            }
            // content.Type must be the name of a TrendLineType, otherwise Enum.Parse throws.
            trendline.TrendLineType = (TrendLineType)Enum.Parse(typeof(TrendLineType), content.Type);
            Finding newFinding = new Finding();
            // A fresh content id and a new finding leave the original content untouched; the copy
            // points at the new finding.
            FindingContent newContent = content.Copy();
            newContent.Id = Guid.NewGuid();
            newContent.FindingId = newFinding.Id;
            FillEquation(newContent, trendline, content.Correlation.XAxisName, content.Correlation.YAxisName);
            ApplicationSpace.Workspace.AddFindingContent(newFinding, newContent);
        }

        private static TrendLineClass Fit(DataTable table, string xName, string yName)
        {
            // Returns null when there is no table or when either column is missing, and callers
            // then skip the column.
            if (table == null || !table.Columns.Contains(xName) || !table.Columns.Contains(yName))
            {
                return null;
            }
            // Cells that are not doubles become null in place rather than being dropped, so x[k]
            // and y[k] always come from the same row.
            List<double?> x = table.AsEnumerable().Select(r => r[xName] is double ? (double?)r[xName] : null).ToList();
            List<double?> y = table.AsEnumerable().Select(r => r[yName] is double ? (double?)r[yName] : null).ToList();
            return TrendlineEngine.CalculateTrendline(x, y, ApplicationSpace.ApplicationOptions.Decimal);
        }

        private static void FillEquation(FindingContent content, TrendLineClass trendline, string xName, string yName)
        {
            // Clearing first stops a copied equation from keeping the old independent names or
            // coefficients.
            content.Equation.Clear();
            content.Equation.Dependent = yName;
            content.Equation.IndependentList.Add(xName);
            content.Equation.Type = trendline.TrendLineType.ToString();
            // Takes the coefficients of whatever type is set at that moment, so each caller sets
            // TrendLineType before calling.
            content.Equation.Coefficients = trendline.Coefficients.ToList();
            content.Equation.Form = content.Equation.GenerateEquationForm(trendline);
        }

        private void UpdateContext()
        {
            DataTable table = ApplicationSpace.Workspace.DataGridDataTable;
            string dependent = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            m_filling = true;
            // Items.Clear runs with m_filling set, so the clear does not reach the shared check
            // states.
            m_independentList.Items.Clear();
            if (table != null)
            {
                // The dependent column is never offered as its own x. Every listed name is
                // expected to have an entry in ColumnCheckedStateInFindersDict.
                foreach (string name in ApplicationSpace.Workspace.Project.IndependentVariableToCheckList.Where(n => n != dependent))
                {
                    m_independentList.Items.Add(name, ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[name].CheckedInCurveFinder);
                }
            }
            m_filling = false;
            Recalculate();
        }

        private void IndependentList_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            if (m_filling)
            {
                return;
            }
            string name = m_independentList.Items[e.Index].ToString();
            ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[name].CheckedInCurveFinder = e.NewValue == CheckState.Checked;
            // ItemCheck fires before CheckedItems changes, so Recalculate is queued with
            // BeginInvoke and runs once the new check state is in place.
            BeginInvoke(new Action(Recalculate));
        }

        /// <summary>One row for each checked independent column and each shown trend line type.</summary>
        private void Recalculate()
        {
            // The cache is rebuilt from scratch, so unchecked columns drop out of it.
            m_trendlines.Clear();
            DataTable statistics = new DataTable();
            statistics.Columns.Add("Independent Variable", typeof(string));
            statistics.Columns.Add("Type", typeof(string));
            statistics.Columns.Add("Equation", typeof(string));
            statistics.Columns.Add("R Squared", typeof(double));
            statistics.Columns.Add("Standard Error", typeof(double));
            string dependent = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            foreach (string independent in m_independentList.CheckedItems.Cast<object>().Select(o => o.ToString()))
            {
                // A single Fit per column, and the type loop below reuses that result.
                TrendLineClass trendline = Fit(ApplicationSpace.Workspace.DataGridDataTable, independent, dependent);
                if (trendline == null)
                {
                    continue;
                }
                m_trendlines[independent] = trendline;
                foreach (TrendLineType type in GlobalDefinitions.GetVisibleTrendlineTypes())
                {
                    trendline.TrendLineType = type;
                    // Types with no coefficients are left out. For example, 2 checked columns and
                    // 3 visible types give 6 rows when every type has coefficients.
                    if (trendline.Coefficients.Length > 0)
                    {
                        statistics.Rows.Add(independent, type.ToString(), trendline.EquationForm, trendline.R2, trendline.StandardError);
                    }
                }
            }
            m_statisticsDataGridView.DataSource = statistics;
            // The format is applied after binding, because binding creates the grid columns.
            GlobalDefinitions.ApplyDataFormat(m_statisticsDataGridView, ApplicationSpace.ApplicationOptions.Decimal);
            DrawSelected();
        }

        private DataGridViewRow SelectedRow
        {
            // MultiSelect is off, so this gives the single selected row, or null when nothing is
            // selected.
            get { return m_statisticsDataGridView.SelectedRows.Count == 1 ? m_statisticsDataGridView.SelectedRows[0] : null; }
        }

        private void DrawSelected()
        {
            Chart chart = m_chart.GetChart();
            // The chart is cleared first, so a missing selection or an uncached column leaves it
            // empty.
            GlobalDefinitions.ClearChart(chart, 0);
            DataGridViewRow row = SelectedRow;
            string dependent = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            if (row == null || !m_trendlines.ContainsKey(row.Cells["Independent Variable"].Value.ToString()))
            {
                return;
            }
            string independent = row.Cells["Independent Variable"].Value.ToString();
            TrendLineClass trendline = m_trendlines[independent];
            // Setting the row's type on the shared object makes the drawn curve match the chosen
            // row.
            trendline.TrendLineType = (TrendLineType)Enum.Parse(typeof(TrendLineType), row.Cells["Type"].Value.ToString());
            chart.ChartAreas[0].AxisX.Title = independent;
            chart.ChartAreas[0].AxisY.Title = dependent;
            chart.Titles[0].Text = row.Cells["Equation"].Value.ToString();
            Series data = new Series("Data") { ChartType = SeriesChartType.Point, Color = Color.SteelBlue };
            // Collects the x values of the plotted points, which set the curve's range.
            List<double> xs = new List<double>();
            foreach (DataRow dataRow in ApplicationSpace.Workspace.DataGridDataTable.Rows)
            {
                if (dataRow[independent] is double && dataRow[dependent] is double)
                {
                    data.Points.AddXY((double)dataRow[independent], (double)dataRow[dependent]);
                    xs.Add((double)dataRow[independent]);
                }
            }
            Series curve = new Series(trendline.TrendLineType.ToString()) { ChartType = SeriesChartType.Line, Color = Color.DarkRed };
            // Draws 51 evenly spaced points from the minimum x to the maximum x, and skips the
            // loop when there is no data. For example, x from 2 to 12 steps by 0.2: 2, 2.2, …, 12.
            for (int i = 0; i <= 50 && xs.Count > 0; i++)
            {
                double x = xs.Min() + (xs.Max() - xs.Min()) * i / 50;
                double y = trendline.SolveForYValue(x);
                // Values that are not finite are skipped, which leaves gaps in the line instead of
                // failing the chart.
                if (!double.IsNaN(y) && !double.IsInfinity(y))
                {
                    curve.Points.AddXY(x, y);
                }
            }
            chart.Series.Add(data);
            chart.Series.Add(curve);
            m_chart.SetChartAxisLabelStyle();
        }

        private void CreateFinding()
        {
            DataGridViewRow row = SelectedRow;
            double xValue;
            if (row == null)
            {
                return;
            }
            // The text is parsed with the current culture, and the user is told when it is not a
            // number.
            if (!double.TryParse(m_xValueTextBox.Text, out xValue))
            {
                ApplicationSpace.EvroRixMessageBox.Show("Enter the x value at which the finding takes the curve's value.");
                return;
            }
            string independent = row.Cells["Independent Variable"].Value.ToString();
            string dependent = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            // The row came from the last Recalculate, so its column is in the cache.
            TrendLineClass trendline = m_trendlines[independent];
            trendline.TrendLineType = (TrendLineType)Enum.Parse(typeof(TrendLineType), row.Cells["Type"].Value.ToString());

            Finding finding = new Finding();
            // When the finding group names a finding, the content joins that finding instead of
            // the new one.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId != Guid.Empty)
            {
                finding.Id = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId;
            }
            FindingContent content = new FindingContent(finding.Id);
            content.Name = "Curve Fit - " + dependent + " / " + independent;
            content.ColumnName = dependent;
            content.Method = GlobalDefinitions.FindingMethodDict["CurveFit"];
            content.Type = trendline.TrendLineType.ToString();
            content.Correlation.XAxisName = independent;
            content.Correlation.YAxisName = dependent;
            content.RegressionEquation.DefineX = xValue;
            // The finding's value is the curve evaluated at the typed x, using the type set just
            // above.
            content.Value = trendline.SolveForYValue(xValue);
            content.RSquare = trendline.R2;
            content.StdEOrStdD = trendline.StandardError;
            FillEquation(content, trendline, independent, dependent);

            // Kept for the replace path, which runs later from the message box event.
            m_newFindingContent = content;
            ApplicationSpace.SaveFindingForm.Finding = finding;
            ApplicationSpace.SaveFindingForm.FindingContent = content;
            ApplicationSpace.SaveFindingForm.FindingActionEnum = ApplicationSpace.Workspace.IsReplacingFinding() ? GlobalDefinitions.FindingActionEnum.Replace : GlobalDefinitions.FindingActionEnum.Create;
            // Marks this control as the owner of the save, so other controls' handlers ignore it.
            ApplicationSpace.SaveFindingForm.CurrentControl = GlobalDefinitions.ApplicationControls.CurveFinder;
            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        private void Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged(object sender, EventArgs e)
        {
            // Acts only on a Create Finding click, and only when the active dock page's unique
            // name maps to this grid as the last one highlighted.
            if (!ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked)
            {
                return;
            }
            string activePageName = ApplicationSpace.MainForm.GetKryptonDockableWorkspace().ActivePage.UniqueName;
            DataGridView last;
            if (ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.TryGetValue(activePageName, out last) && last == m_statisticsDataGridView)
            {
                CreateFinding();
            }
        }

        /// <summary>Shows a pushed curve finding: its independent column and type are selected.</summary>
        private void Workspace_OnPushFindingToControls(object sender, EventArgs e)
        {
            FindingContent content = ApplicationSpace.Workspace.FindingContent;
            if (content == null || content.Method != GlobalDefinitions.FindingMethodDict["CurveFit"])
            {
                return;
            }
            // DefineX is nullable; an empty box means the pushed finding had no x.
            m_xValueTextBox.Text = content.RegressionEquation.DefineX.HasValue ? content.RegressionEquation.DefineX.Value.ToString() : "";
            // Selects the row matching the finding's x column and type, and deselects the rest;
            // the selection change then redraws the chart. When no row matches, nothing stays
            // selected.
            foreach (DataGridViewRow row in m_statisticsDataGridView.Rows)
            {
                row.Selected = row.Cells["Independent Variable"].Value.ToString() == content.Correlation.XAxisName &&
                               row.Cells["Type"].Value.ToString() == content.Type;
            }
        }

        private void SaveFindingForm_OnSaveFindingFormButtonClicked(object sender, EventArgs e)
        {
            // Handles only an OK save that this control started.
            if (ApplicationSpace.SaveFindingForm.DialogResult != DialogResult.OK ||
                ApplicationSpace.SaveFindingForm.CurrentControl != GlobalDefinitions.ApplicationControls.CurveFinder)
            {
                return;
            }
            if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Create)
            {
                ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.SaveFindingForm.Finding, ApplicationSpace.SaveFindingForm.FindingContent);
            }
            else if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Replace)
            {
                // The action is set before Show, so the answer is handled by the message box
                // handler below.
                ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.ReplaceCurveEquationFinding;
                ApplicationSpace.EvroRixMessageBox.Show("Are you sure to replace the current finding?", "Replace Finding", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            }
        }

        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.ReplaceCurveEquationFinding &&
                ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes &&
                ApplicationSpace.SaveFindingForm.CurrentControl == GlobalDefinitions.ApplicationControls.CurveFinder)
            {
                // The new content takes the id of the last pushed content, which is removed, and
                // is then added to the finding named by its FindingId.
                m_newFindingContent.Id = ApplicationSpace.Workspace.LastPushedFindingContent.Id;
                ApplicationSpace.Workspace.ProjectFindings.RemoveFindingContent(ApplicationSpace.Workspace.LastPushedFindingContent);
                ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.Workspace.GetFinding(m_newFindingContent.FindingId), m_newFindingContent);
            }
        }
    }
}
