/*
 * Lets the user pick a dependent column and a set of independent columns, then ranks every ordered
 * pair among them by absolute correlation in a read-only grid, while a ChartGrid shows the same
 * columns plus "Name". Workspace events drive the refreshes: ribbon option changes run
 * UpdateContext, which refills the combo box and checked list, and each user check writes the
 * state back to ColumnCheckedStateInFindersDict before recomputing the chart and grid. The grid
 * and the chart keep each other's highlight in step through m_previouslySelectedIDV and
 * m_previouslySelectedDV. Findings of the RegressionEquation method save and restore the checked
 * names and the selected pair, and two header arrows collapse and restore the split panels.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using ComponentFactory.Krypton.Toolkit;
using Accord.Controls;

namespace EvroRix
{
    public partial class DependencyFinderUserControl : EvroRixBaseControl
    {
        /// <summary>
        /// InitializeComponent has to run first, because it creates the controls and the single
        /// ButtonSpec in each header group that the following lines index as ButtonSpecs[0].
        /// SetDefaultValues comes last so that the chart panel is added once the split containers
        /// exist.
        /// </summary>
        public DependencyFinderUserControl()
        {
            InitializeComponent();
            kryptonHeaderGroupCorrelationVar.ButtonSpecs[0].Click += OnGroupCorrelationVarLeftRight;
            kryptonHeaderGroupStatistics.ButtonSpecs[0].Click += OnGroupStatisticsRightLeft;
            ApplicationSpace.Workspace.OnRibbonBarHomeTabOptionsChanged += Workspace_OnRibbonBarHomeTabOptionsChanged;
            ApplicationSpace.Workspace.OnAddFinding += Workspace_OnAddFinding;
            ApplicationSpace.Workspace.OnPushFindingToControls += Workspace_OnPushFindingToControls;
            ApplicationSpace.ApplicationOptions.OnDataFormatChanged += ApplicationOptions_OnDataFormatChanged;
            m_correlationChart.OnChartClicked += m_correlationChart_OnChartClicked;
            m_correlationChart.OnChartDoubleClicked += m_correlationChart_OnChartDoubleClicked;
            m_correlationChart.OnDependentVariableTextBoxDoubleClicked += m_correlationChart_OnDependentVariableTextBoxDoubleClicked;
            SetDefaultValues();
        }
        /// <summary>
        /// Resets all state and then hosts the chart's TablePanel in the left pane of the inner
        /// split. The panel is sized 10 pixels smaller than that pane in each direction; at the
        /// designer size the pane is 361 by 472, which gives 351 by 462.
        /// </summary>
        public void SetDefaultValues()
        {
            ResetControls();
            ShowHideControls();

            mySplitContainerChartGridAndStatistics.Panel1.Controls.Add(m_correlationChart.TablePanel);
            m_correlationChart.TablePanel.Size = new Size(mySplitContainerChartGridAndStatistics.Panel1.Size.Width - 10, mySplitContainerChartGridAndStatistics.Panel1.Size.Height - 10);
            mySplitContainerChartGridAndStatistics.BackColor = GlobalDefinitions.ControlDefaultBackColor;
        }
        public KryptonComboBox GetDependentVariableComboBoxControl()
        {
            return kryptonComboBoxDV;
        }
        public KryptonDataGridView GetStatisticsDataGridView()
        {
            return kryptonDataGridViewStatistics;
        }
        public KryptonCheckedListBox GetSIVCheckedListControl()
        {
            return checkedListBoxCorrelation;
        }
        public ChartGrid GetChartGrid()
        {
            return m_correlationChart;
        }
        private void Workspace_OnRibbonBarHomeTabOptionsChanged(object sender, EventArgs e)
        {
            UpdateContext();
        }
        /// <summary>
        /// Records the current selection into a finding, but only for RegressionEquation findings.
        /// The stored names are replaced by the current checked list, and the X and Y axis names
        /// are taken only when exactly one grid row is selected. Cell 0 holds the independent and
        /// cell 1 the dependent variable, following the column order built in
        /// GetStatisticsDataTable. With zero or several rows selected, the earlier axis names are
        /// kept.
        /// </summary>
        private void Workspace_OnAddFinding(object sender, EventArgs e)
        {
            FindingContent mfi = ApplicationSpace.Workspace.FindingContent;
            if (mfi == null)
            {
                return;
            }
            if (mfi.Method != GlobalDefinitions.FindingMethodDict["RegressionEquation"])
            {
                return;
            }
            mfi.Correlation.SelectedItemNames.Clear();
            mfi.Correlation.SelectedItemNames.AddRange(GlobalDefinitions.GetIndependentVariableToCheckList("Dependency Finder"));

            if (kryptonDataGridViewStatistics.SelectedRows.Count == 1)
            {
                mfi.Correlation.XAxisName = kryptonDataGridViewStatistics.SelectedRows[0].Cells[0].Value.ToString();
                mfi.Correlation.YAxisName = kryptonDataGridViewStatistics.SelectedRows[0].Cells[1].Value.ToString();
            }
        }
        /// <summary>
        /// Reverses Workspace_OnAddFinding. It returns early when the finding has no stored names,
        /// leaving the current checks untouched. Every SetItemChecked below raises ItemCheck, which
        /// updates the dictionary and recomputes the chart and the grid. By the time the grid is
        /// searched for the saved pair, it already reflects the restored checks.
        /// </summary>
        private void Workspace_OnPushFindingToControls(object sender, EventArgs e)
        {
            FindingContent mfi = ApplicationSpace.Workspace.FindingContent;
            if (mfi == null)
            {
                return;
            }
            if (mfi.Method != GlobalDefinitions.FindingMethodDict["RegressionEquation"])
            {
                return;
            }
            if (mfi.Correlation.SelectedItemNames.Count == 0)
            {
                return;
            }

            // Clear all checkbx 
            for (int i = 0; i < checkedListBoxCorrelation.Items.Count; i++)
            {
                checkedListBoxCorrelation.SetItemChecked(i, false);
            }

            // A stored name is matched to a list item by linear search, after carriage returns are
            // removed from both sides. Names that are not found are skipped.
            foreach (string item in ApplicationSpace.Workspace.FindingContent.Correlation.SelectedItemNames)
            {
                int index = 0;
                bool indexFind = false;
                foreach (object ob in checkedListBoxCorrelation.Items)
                {
                    if (GlobalDefinitions.RemoveCarriageReturn(item) == GlobalDefinitions.RemoveCarriageReturn(ob.ToString()))
                    {
                        indexFind = true;
                        break;
                    }
                    index++;
                }
                if (indexFind)
                {
                    checkedListBoxCorrelation.SetItemChecked(index, true);
                }
            }

            string xName = mfi.Correlation.XAxisName;
            string yName = mfi.Correlation.YAxisName;
            // Without both axis names there is no pair to reselect, so the checks stay restored
            // and nothing is highlighted.
            if (xName == "" || yName == "")
            {
                return;
            }
            foreach (DataGridViewRow item in kryptonDataGridViewStatistics.Rows)
            {
                if (item.Cells["Independent Variable"].Value.ToString() == xName && item.Cells["Dependent Variable"].Value.ToString() == yName)
                {
                    item.Selected = true;
                    m_correlationChart.HighlightChart(xName, yName);
                    break;
                }

            }
            
        }
        private void ApplicationOptions_OnDataFormatChanged(object sender, EventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewStatistics, ApplicationSpace.ApplicationOptions.Decimal);
        }
        /// <summary>
        /// Syncs the chart back to the grid. ClearSelection runs first so that at most one row
        /// stays selected, and no row is selected when the clicked pair is absent. The remembered
        /// pair fields are not updated here.
        /// </summary>
        private void m_correlationChart_OnChartClicked(object sender, MyEventArgs e)
        {
            kryptonDataGridViewStatistics.ClearSelection();
            foreach (DataGridViewRow item in kryptonDataGridViewStatistics.Rows)
            {

                if (item.Cells[0].Value.ToString() == e.MyDataStruct.XAxisName && item.Cells[1].Value.ToString() == e.MyDataStruct.YAxisName)
                {
                    item.Selected = true;
                    break;
                }

            }
        }
        /// <summary>
        /// The value written is the one already held, so any effect comes from the assignment
        /// itself through the property's setter, not from a change of options.
        /// </summary>
        private void m_correlationChart_OnChartDoubleClicked(object sender, EventArgs e)
        {
            ApplicationSpace.Workspace.DependencyFinderOptions = ApplicationSpace.Workspace.DependencyFinderOptions;
        }
        private void m_correlationChart_OnDependentVariableTextBoxDoubleClicked(object sender, EventArgs e)
        {
            ApplicationSpace.Workspace.DependencyFinderOptions = ApplicationSpace.Workspace.DependencyFinderOptions;
        }
        /// <summary>
        /// Emptying the remembered pair stops DataSourceChanged from reselecting a row after the
        /// reset. The flag goes back to true so that later user checks recompute again.
        /// </summary>
        private void ResetControls()
        {
            m_previouslySelectedDV = "";
            m_previouslySelectedIDV = "";
            m_singleIndenpendentVariableCheck = true;

            kryptonComboBoxDV.Items.Clear();
            checkedListBoxCorrelation.Items.Clear();
            ClearCorrelationTabControls();
        }
        /// <summary>
        /// The steps run in order: rebuild the combo box when ApplicationSpace asks for it, refill
        /// the checked list, then align the combo box with the ribbon's column. If there is no data
        /// table after a rebuild, the method returns before ShowHideControls, so the emptied
        /// controls keep their current visibility.
        /// </summary>
        private void UpdateContext()
        {
            if (ApplicationSpace.RebuildDVComboBox)
            {
                ResetControls();
                if (ApplicationSpace.Workspace.DataGridDataTable == null)
                {
                    return;
                }
                FillDependentVariablesComboBoxControl();
            }
            UpdatelCheckedListBoxCorrelationControl();

            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName != null)
            {
                // The combo box is set only when its text differs from the ribbon's value.
                // kryptonComboBoxDV_SelectedIndexChanged writes back to the ribbon options only on
                // a difference, which keeps the two from updating each other endlessly.
                if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName != 
                    (kryptonComboBoxDV.SelectedItem == null ? null : kryptonComboBoxDV.SelectedItem.ToString()))
                {
                    kryptonComboBoxDV.SelectedItem = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
                }
            }
            ShowHideControls();
        }
        /// <summary>
        /// The first block decides whether the grid is visible: it is hidden when the selected
        /// column is the empty string or when no independent variable is checked. A null column
        /// name is not "" and so counts as selected. The second block can override the checked
        /// list's visibility. The combo box and the list are enabled only for the All or NonText
        /// grid options and only when the product is licensed.
        /// </summary>
        private void ShowHideControls()
        {
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == "" ||
                GlobalDefinitions.GetIndependentVariableToCheckList("Dependency Finder").Count == 0)
            {
                checkedListBoxCorrelation.Visible = false;
                kryptonDataGridViewStatistics.Visible = false;
            }
            else
            {
                checkedListBoxCorrelation.Visible = true;
                kryptonDataGridViewStatistics.Visible = true;
            }

            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.All ||
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.NonText)
            {
                if (ApplicationSpace.IsLicensed)
                {
                    kryptonComboBoxDV.Enabled = true;
                    checkedListBoxCorrelation.Enabled = true;
                    checkedListBoxCorrelation.Visible = true;
                }
               
                else
                {
                    kryptonComboBoxDV.Enabled = false;
                    checkedListBoxCorrelation.Enabled = false;
                    checkedListBoxCorrelation.Visible = false;
                }
            }
            else
            {
                kryptonComboBoxDV.Enabled = false;
                checkedListBoxCorrelation.Enabled = false;
                checkedListBoxCorrelation.Visible = false;
            }
           
        }
        // Correlation Variables Left Right
        private void OnGroupCorrelationVarLeftRight(object sender, EventArgs e)
        {
            mySplitContainerCorrelation.SuspendLayout();

            if (mySplitContainerCorrelation.FixedPanel == FixedPanel.None)
            {
                mySplitContainerCorrelation.FixedPanel = FixedPanel.Panel1;
                mySplitContainerCorrelation.IsSplitterFixed = true;

                _widthLRCorrelation = mySplitContainerCorrelation.SplitterDistance;

                int headerWidth = kryptonHeaderGroupCorrelationVar.Width;
                int headerHeight = kryptonHeaderGroupCorrelationVar.PreferredSize.Height;

                mySplitContainerCorrelation.Panel1MinSize = headerHeight;
                mySplitContainerCorrelation.SplitterDistance = headerHeight;

                kryptonHeaderGroupCorrelationVar.HeaderPositionPrimary = VisualOrientation.Right;
                kryptonHeaderGroupCorrelationVar.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Near;
            }
            else
            {
                mySplitContainerCorrelation.FixedPanel = FixedPanel.None;
                mySplitContainerCorrelation.IsSplitterFixed = false;
                mySplitContainerCorrelation.Panel1MinSize = 100;

                mySplitContainerCorrelation.SplitterDistance = _widthLRCorrelation;

                kryptonHeaderGroupCorrelationVar.HeaderPositionPrimary = VisualOrientation.Top;
                kryptonHeaderGroupCorrelationVar.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Far;
            }

            mySplitContainerCorrelation.ResumeLayout();
        }
        // Statistics Right Left
        private void OnGroupStatisticsRightLeft(object sender, EventArgs e)
        {
            mySplitContainerChartGridAndStatistics.SuspendLayout();

            if (mySplitContainerChartGridAndStatistics.FixedPanel == FixedPanel.None)
            {
                mySplitContainerChartGridAndStatistics.FixedPanel = FixedPanel.Panel2;
                mySplitContainerChartGridAndStatistics.IsSplitterFixed = true;
                _widthChartGrid = mySplitContainerChartGridAndStatistics.SplitterDistance;

                int headerWidth = kryptonHeaderGroupStatistics.Width;
                int headerHeight = kryptonHeaderGroupStatistics.PreferredSize.Height;

                mySplitContainerChartGridAndStatistics.Panel2MinSize = headerHeight;

                int distance = mySplitContainerChartGridAndStatistics.SplitterDistance + headerWidth - headerHeight;
                mySplitContainerChartGridAndStatistics.SplitterDistance = distance;

                kryptonHeaderGroupStatistics.HeaderPositionPrimary = VisualOrientation.Right;
                kryptonHeaderGroupStatistics.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Near;
            }
            else
            {
                mySplitContainerChartGridAndStatistics.FixedPanel = FixedPanel.None;
                mySplitContainerChartGridAndStatistics.IsSplitterFixed = false;
                mySplitContainerChartGridAndStatistics.Panel2MinSize = 100;

                mySplitContainerChartGridAndStatistics.SplitterDistance = _widthChartGrid;

                kryptonHeaderGroupStatistics.HeaderPositionPrimary = VisualOrientation.Top;
                kryptonHeaderGroupStatistics.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Far;
            }

            mySplitContainerChartGridAndStatistics.ResumeLayout();
        }
        /// <summary>
        /// Setting DataSource to null makes DataSourceChanged return at once, so no row is
        /// reselected while the controls are being cleared.
        /// </summary>
        private void ClearCorrelationTabControls()
        {
            checkedListBoxCorrelation.Items.Clear();
            m_correlationChart.SetDefaultValues();
            kryptonDataGridViewStatistics.DataSource = null;
        }
        /// <summary>
        /// ItemCheck fires before the list applies the new state, so e.NewValue rather than the
        /// list's checked items gives the state being set. An Indeterminate value leaves the
        /// dictionary as it was. The flag is false during the bulk checking in
        /// UpdatelCheckedListBoxCorrelationControl, so only the final check there triggers the
        /// costly recompute.
        /// </summary>
        public void checkedListBoxCorrelation_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            kryptonDataGridViewStatistics.DataSource = null;

            string s = checkedListBoxCorrelation.Items[e.Index].ToString();

            if (e.NewValue == CheckState.Checked)
            {
                ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[s].CheckedInDependencyFinder = true;
            }
            else if (e.NewValue == CheckState.Unchecked)
            {
                ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[s].CheckedInDependencyFinder = false;
            }
            if (!m_singleIndenpendentVariableCheck)
            {
                return;
            }
            UpdateCorrelationTabChartTabControls();
            ShowHideControls();
        }
        /// <summary>
        /// The variable list always starts with the dependent column followed by the checked
        /// independents, so it is never empty and both Count checks pass. For example, with
        /// dependent "Price" and checked "Area" and "Age", the chart gets columns Name, Price, Area
        /// and Age, and the statistics get Price, Area and Age. DefaultView.ToTable copies the rows
        /// through the table's current view.
        /// </summary>
        private void UpdateCorrelationTabChartTabControls()
        {
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;

            List<string> allVarialbeList = new List<string>();
            allVarialbeList.Add(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName);
            allVarialbeList.AddRange(GlobalDefinitions.GetIndependentVariableToCheckList("Dependency Finder"));
            List<string> checkedVariableList = new List<string>();
            if (allVarialbeList.Count > 0)
            {
                checkedVariableList.Add("Name");
                checkedVariableList.AddRange(allVarialbeList);

            }
            DataTable dt = new DataTable();
            if (checkedVariableList.Count > 0)
            {
                dt = ApplicationSpace.Workspace.DataGridDataTable.DefaultView.ToTable(false, checkedVariableList.ToArray());

            }
            m_correlationChart.ChartSourceDataTable = dt;

            kryptonDataGridViewStatistics.DataSource = GetStatisticsDataTable(allVarialbeList);
            
        }
        /// <summary>
        /// Items are only appended here, so callers must clear the combo box first, as
        /// ResetControls does in UpdateContext.
        /// </summary>
        private void FillDependentVariablesComboBoxControl()
        {
            foreach (string s in ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList)
            {
                kryptonComboBoxDV.Items.Add(s);
            }
        }
        /// <summary>
        /// Runs only when the selected column is not the empty string. It rebuilds the list from
        /// the project's candidates and records the indices that should start checked. The flag is
        /// false for all but the last SetItemChecked, so ItemCheck updates the dictionary each time
        /// but recomputes once. For indices [0, 2, 5], only the check at 5 recomputes. When no
        /// index is checked, nothing recomputes and the flag is still restored to true.
        /// </summary>
        private void UpdatelCheckedListBoxCorrelationControl()
        {
            var rhto = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
            if (rhto.SelectedColumnName != "")
            {
                checkedListBoxCorrelation.Items.Clear();

                kryptonComboBoxDV.SelectedItem = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;

                List<string> checkedItemList = GlobalDefinitions.GetIndependentVariableToCheckList("Dependency Finder");
                List<int> checedIndexList = new List<int>();
                foreach (string s in ApplicationSpace.Workspace.Project.IndependentVariableToCheckList)
                {

                    int i = checkedListBoxCorrelation.Items.Add(s);
                    if (checkedItemList.Contains(s))
                    {
                        checedIndexList.Add(i);
                    }
                }
                m_singleIndenpendentVariableCheck = false;
                for (int i = 0; i < checedIndexList.Count; i++)
                {
                    if (i == checedIndexList.Count - 1)
                    {
                        m_singleIndenpendentVariableCheck = true;
                    }

                    checkedListBoxCorrelation.SetItemChecked(checedIndexList[i], true);
                }
                m_singleIndenpendentVariableCheck = true;
            }
        }

        /// <summary>
        /// Returns a table with no columns when there are fewer than two variables. Otherwise it
        /// computes the correlation matrix with pair preprocessing and adds one row for each
        /// off-diagonal cell: X is column m, Y is row n, and the value is the absolute matrix
        /// entry. With k variables this gives k*(k-1) rows, so each pair appears in both
        /// orientations; three variables give six rows. The first variable is the dependent column,
        /// so it also appears in the "Independent Variable" column.
        /// </summary>
        private DataTable GetStatisticsDataTable(List<string> checkedItemList)
        {
            // Prepare a table to be shown in the datagridview
            DataTable dt = new DataTable();
            if (checkedItemList.Count == 0 || checkedItemList.Count == 1)
            {
                return dt;
            }
            string[] selectedFields = checkedItemList.ToArray();
            DataTable dtCorrelation = new DataTable();
            PriceDescriptiveAnalysis da = new PriceDescriptiveAnalysis(ApplicationSpace.Workspace.DataGridDataTable.DefaultView.ToTable(false, checkedItemList.ToArray()), selectedFields,GlobalDefinitions.CorrelationDataPrepocessType.Pair);
            da.Compute();
            ArrayDataView array = new ArrayDataView(da.CorrelationMatrix, selectedFields);

            if (dt != null && array != null)
            {
                // Add columns
                dt.Columns.Add("Independent Variable", typeof(string));
                dt.Columns.Add("Dependent Variable", typeof(string));
                // Other handlers read cells 0 and 1 by position as the independent and dependent
                // names, so the order of these columns must stay as it is.
                dt.Columns.Add("|R Value|", typeof(double));

                List<GlobalDefinitions.CorrelationXY> list = new List<GlobalDefinitions.CorrelationXY>();
                int rowCount = array.RowCount;
                int columnCount = array.ColumnsCount;
                // With fewer than two matrix rows, the table is returned with its three columns
                // but no rows.
                if (rowCount < 2)
                {
                    return dt;
                }
                for (int n = 0; n < rowCount; n++)
                {
                    for (int m = 0; m < columnCount; m++)
                    {
                        if (n != m)
                        {
                            GlobalDefinitions.CorrelationXY xy = new GlobalDefinitions.CorrelationXY();
                            xy.X = array.ColumnNames[m];
                            xy.Y = array.ColumnNames[n];
                            double value = Convert.ToDouble(array.ArrayData.GetValue(n, m));
                            xy.Value = Math.Abs(value);
                            list.Add(xy);

                        }
                    }
                }

                foreach (GlobalDefinitions.CorrelationXY item in list)
                {
                    dt.Rows.Add(new object[] { item.X, item.Y, item.Value });
                }
                DataView dv = dt.DefaultView;
                // The column name is bracketed because it contains pipe characters. ToTable from
                // the sorted view puts the rows in descending order of absolute R.
                dv.Sort = "[|R Value|] desc";
                dt = dv.ToTable();
            }
            return dt;

        }
        /// <summary>
        /// Registering this grid and restyling it happen before the index check, so they also run
        /// for header and row-header clicks, where an index is -1.
        /// </summary>
        private void kryptonDataGridViewStatistics_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {
            GlobalDefinitions.SetLastHighlightedDGV("Dependency Finder", kryptonDataGridViewStatistics);
            GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(this, kryptonDataGridViewStatistics);

            if (e.RowIndex < 0 || e.ColumnIndex < 0)
            {
                return;
            }
            if (e.Button == MouseButtons.Left)
            {
                // Highlight correlation chart
                string sIV = kryptonDataGridViewStatistics.Rows[e.RowIndex].Cells["Independent Variable"].Value.ToString();
                string sDV = kryptonDataGridViewStatistics.Rows[e.RowIndex].Cells["Dependent Variable"].Value.ToString();
                // The chart is highlighted again only when the clicked pair differs from the
                // remembered one, which avoids redrawing for repeated clicks on the same row.
                if (m_previouslySelectedIDV != sIV || m_previouslySelectedDV != sDV)
                {
                    m_previouslySelectedIDV = sIV;
                    m_previouslySelectedDV = sDV;

                    m_correlationChart.HighlightChart(m_previouslySelectedIDV, m_previouslySelectedDV);
                }
            }
            else if (e.Button == MouseButtons.Right)
            {
                // The shared menu strip is emptied and refilled on every right click so that it
                // holds only this grid's two copy commands. It is shown only when the owner is
                // EvroRix.
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();

                ToolStripMenuItem mnuItem = new ToolStripMenuItem("Copy");
                mnuItem.Click += mnuCopy_Click;
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuItem });

                ToolStripMenuItem mnuItemWithHeader = new ToolStripMenuItem("Copy With Header");
                mnuItemWithHeader.Click += mnuCopyWithHeader_Click;
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuItemWithHeader });

                if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                {
                    // Cursor.Position is in screen coordinates, so it is converted to grid client
                    // coordinates before it is passed to Show.
                    Point point = kryptonDataGridViewStatistics.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(kryptonDataGridViewStatistics, point);
                }
            }
        }
        // Thie event is fired after above filling finishes, Much faster
        private void kryptonDataGridViewStatistics_DataSourceChanged(object sender, EventArgs e)
        {
            // A null DataSource occurs at each unbind, for example at the start of every
            // ItemCheck, and has no rows to restore or format.
            DataGridView dgvFromSender = sender as DataGridView;
            if (dgvFromSender.DataSource == null)
            {
                return;
            }
            // If the previously selected rows still exist after update, the previous selection should be well kept
            dgvFromSender.ClearSelection();

            // After a recompute, the remembered pair is reselected and the chart is highlighted
            // again if that pair still exists in the new rows. Otherwise the grid stays without a
            // selection.
            if (m_previouslySelectedDV != "" && m_previouslySelectedIDV != "")
            {
                for (int i = 0; i < dgvFromSender.Rows.Count; i++)
                {
                    if (dgvFromSender.Rows[i].Cells["Independent Variable"].Value.ToString() == m_previouslySelectedIDV &&
                        dgvFromSender.Rows[i].Cells["Dependent Variable"].Value.ToString() == m_previouslySelectedDV)
                    {
                        dgvFromSender.Rows[i].Cells["Independent Variable"].Selected = true;
                        m_correlationChart.HighlightChart(m_previouslySelectedIDV, m_previouslySelectedDV);
                        break;
                    }
                }
            }

            // Formatting is reapplied on every rebind, because each new data source brings new
            // rows.
            GlobalDefinitions.ApplyDataFormat(dgvFromSender, ApplicationSpace.ApplicationOptions.Decimal);
        }
        private void mnuCopy_Click(object sender, EventArgs e)
        {
            // Copy
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewStatistics, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }
        private void mnuCopyWithHeader_Click(object sender, EventArgs e)
        {
            // Copy
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewStatistics, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }
        private void kryptonDataGridViewStatistics_KeyDown(object sender, KeyEventArgs e)
        {
            // Key handling is passed to the shared Ctrl+C helper. The cast assumes this handler is
            // attached only to a KryptonDataGridView.
            GlobalDefinitions.CtrlCPressed((KryptonDataGridView)sender);
        }
        /// <summary>
        /// The selection is written into the ribbon options only when it differs. The options
        /// object is then assigned back to its own property, so its setter runs and the workspace's
        /// listeners, this control included, can refresh.
        /// </summary>
        private void kryptonComboBoxDV_SelectedIndexChanged(object sender, EventArgs e)
        {
            string s = kryptonComboBoxDV.SelectedItem.ToString();
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName != s)
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = s;
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
            }
        }
        private void kryptonComboBoxDV_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // SelectionChangeCommitted fires only for user selections, not for code setting
            // SelectedItem. A user choice of a new dependent variable therefore resets the
            // selected row id to Guid.Empty.
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId = Guid.Empty;
        }
        private void kryptonDataGridViewStatistics_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            // After a column header click sorts the grid, the decimal format is applied again to
            // the grid.
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewStatistics, ApplicationSpace.ApplicationOptions.Decimal);
        }
    }
}
