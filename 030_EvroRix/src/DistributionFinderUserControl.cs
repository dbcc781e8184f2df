/*
 * Shows the numeric column selected on the ribbon as descriptive statistics in a grid, plus either
 * a box plot or a histogram/CDF chart, and lets a statistic cell be saved as a finding. Workspace
 * ribbon changes drive UpdateContext, which reloads the column into m_sourceMatrix and
 * m_sortedOneDimensionalArray, builds the statistics table, refreshes both charts and syncs the
 * settings controls. The grid itself is bound only when the workspace raises its distribution data
 * source event. Findings are created or replaced in two steps: a context menu or ribbon click
 * fills SaveFindingForm, whose button event either adds the content or asks for confirmation, and
 * the message box event then does the replace. The Filter Outliers button turns the whisker choice
 * into percentile bounds and hands them to the workspace through DistributionFinderOptions.
 */
#region using directives

using System;
using System.Data;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

using ComponentFactory.Krypton.Toolkit;
using Accord.Statistics.Analysis;
using Accord.Statistics.Distributions.Fitting;
using Accord.Math;
using System.Windows.Forms.Integration;
using System.Windows.Forms.DataVisualization.Charting;

#endregion

namespace EvroRix
{
    public partial class DistributionFinderUserControl : EvroRixBaseControl
    {
        #region Member Fields

        /// <summary>
        /// Static, so every instance of this control shares one data logic object; UpdateContext
        /// resets it and then refreshes it before reading PointCount.
        /// </summary>
        public static DistributionDataLogic m_dataLogic = new DistributionDataLogic();

        /// <summary>
        /// Single numeric column from the workspace data table; null when no usable float column is
        /// selected, and UpdateStatisticsDataGridView then clears the statistics table.
        /// </summary>
        private double[,]                   m_sourceMatrix;
        /// <summary>
        /// Sorted copy of the column values; GetValueByPercentage interpolates over it, and Filter
        /// Outliers returns early while it is null or empty.
        /// </summary>
        private double[]                    m_sortedOneDimensionalArray;

        /// <summary>
        /// Order matters: the whisker combo index maps to a percentile as (3 - index) * 5, so index
        /// 0 gives 15, 1 gives 10 and 2 gives 5.
        /// </summary>
        private string[]                    m_whiskerOptions        = { "15/85th Percentile", "10/90th Percentile", "5/95th Percentile" };
        /// <summary>
        /// The chart type handler matches these texts, "Histogram" and "CDF", literally; any other
        /// choice shows the box plot.
        /// </summary>
        private string[]                    m_chartTypes            = { "Box Plot", "Histogram", "CDF" };
        /// <summary>
        /// Index 0 ("Custom") means the bin count comes from the text box; the other indices are
        /// passed to the histogram as its BinsOptions rule.
        /// </summary>
        private string[]                    m_binOptions            = { "Custom", "Square Root", "Sturges's Formula", "Rice Rule" };

        /// <summary>
        /// Stays -1 until a whisker option is chosen; UpdateBoxPlotSettings turns -1 into 0 when it
        /// first fills the combo.
        /// </summary>
        private int                         m_whiskerSelectedIndex  = -1;
        /// <summary>
        /// Bin count last applied, either read back from the histogram in UpdateContext or accepted
        /// from the text box.
        /// </summary>
        private int                         m_previousBin           = -1;

        /// <summary>
        /// Guard set while code writes the bin text box: it makes the TextChanged handler ignore
        /// the change and stops SetHistogramBin from switching the bin combo to "Custom".
        /// </summary>
        private bool                        m_binsOptionChanging    = false;

        /// <summary>
        /// Replacement content built by the "Replace Data Finding" menu and kept until the user
        /// confirms in the message box, whose handler reads it.
        /// </summary>
        private FindingContent              m_newFindingContent;

        /// <summary>
        /// Splitter distance saved when the left pane collapses, restored when it expands again.
        /// </summary>
        private int                         _widthLeftPaneSplitter  = -1;
        /// <summary>
        /// Same for the right pane; -1 until the first collapse.
        /// </summary>
        private int                         _widthRightPaneSplitter = -1;

        #endregion

        /// <summary>
        /// InitializeComponent must run first, because everything below reaches controls it
        /// creates, including ButtonSpecs[0] of both header groups.
        /// </summary>
        public DistributionFinderUserControl()
        {
            InitializeComponent();

            kryptonHeaderGroupLeftPane.ButtonSpecs[0].Click                             += new EventHandler(OnGroupLeftPaneLeftRight);
            kryptonHeaderGroupRightPane.ButtonSpecs[0].Click                            += new EventHandler(OnGroupRightPaneLeftRight);

            // Hook up events
            ApplicationSpace.Workspace.OnDistributionDataGridViewDataSourceChanged    += new Workspace.DistributionDataGridViewDataSourceChangedEventHandler(Workspace_OnDistributionDataGridViewDataSourceChanged);
            // These subscriptions live on application-wide objects, so the workspace, message box
            // and save form hold a reference to this control from here on.
            ApplicationSpace.Workspace.OnRibbonBarHomeTabOptionsChanged               += new Workspace.RibbonBarHomeTabOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabOptionsChanged);
            ApplicationSpace.Workspace.OnRibbonBarHomeTabFindingGroupOptionsChanged   += new Workspace.OnRibbonBarHomeTabFindingGroupOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged);
            ApplicationSpace.Workspace.OnAddFinding                                   += new Workspace.AddFindingEventHandler(Workspace_OnAddFinding);
            ApplicationSpace.Workspace.OnPushFindingToControls                        += new Workspace.PushFindingToControlsEventHandler(Workspace_OnPushFindingToControls);
            ApplicationSpace.Workspace.OnPostAddFindingEquation                       += new Workspace.PostAddFindingEquationEventHandler(Workspace_OnPostAddFindingEquation);

            // Both finding dialogs are shared across the application; each handler below checks
            // CurrentControl so it only reacts to actions started from this control.
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked         += new EvroRixMessageBox.MessageBoxButtonClickedEventHandler(EvroRixMessageBox_OnMessageBoxButtonClicked);
            ApplicationSpace.SaveFindingForm.OnSaveFindingFormButtonClicked           += new SaveFindingForm.SaveFindingFormButtonClickedEventHandler(SaveFindingForm_OnSaveFindingFormButtonClicked);

            ApplicationSpace.ApplicationOptions.OnDataFormatChanged                   += new AppOptions.DataFormatChangedEventHandler(ApplicationOptions_OnDataFormatChanged);

            // Items go in before SetDefaultValues, which only selects an index when the combo
            // already has items.
            kryptonComboDistributionChartType.Items.AddRange(m_chartTypes);
            comboBinOptions.Items.AddRange(m_binOptions);
            
            // Set default values for all controls
            SetDefaultValues();
        }

        /// <summary>
        /// Setting SelectedIndex here fires the matching SelectedIndexChanged handlers, so the
        /// chart type choice of index 0 ("Box Plot") also toggles which controls are visible.
        /// </summary>
        public void SetDefaultValues()
        {
            // The whisker combo is still empty on the first call; UpdateBoxPlotSettings fills it
            // later.
            if (kryptonComboWPercentiles.Items.Count > 0)
                kryptonComboWPercentiles.SelectedIndex = 0;

            if (kryptonComboDistributionChartType.Items.Count > 0)
                kryptonComboDistributionChartType.SelectedIndex = 0;

            // Index 1 is "Square Root"; index 0 ("Custom") would be ignored by the bin option
            // handler.
            if (comboBinOptions.Items.Count > 1)
                comboBinOptions.SelectedIndex = 1;

            labelObservations.Text                      = "Observations:";

            mySplitContainerChartAndStatistics.BackColor = GlobalDefinitions.ControlDefaultBackColor;

            // The histogram is reset before HandleCheckBoxStates, which copies the chart's check
            // and enable flags into the check boxes.
            myHistogramChart.SetDefaultValues();

            HandleCheckBoxStates();

            // Filter Outliers is only enabled for a licensed application.
            if (ApplicationSpace.IsLicensed)
                kryptonButtonFilterOutliers.Enabled = true;
            else
                kryptonButtonFilterOutliers.Enabled = false;

            // The dependent variable combo stays empty until UpdateContext refills it.
            ResetComboBoxDVControls();
            ShowHideControls();
        }

        public KryptonComboBox GetDependentVariableComboBoxControl()
        {
            return kryptonComboBoxDV;
        }

        #region Left and Right Pane Routines

        /// <summary>
        /// Clicking on the Left Side's <, >
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnGroupLeftPaneLeftRight(object sender, EventArgs e)
        {
            buttonSpecLeftRightClicked();
        }

        /// <summary>
        /// Collapses or expands the left pane depending on whether Panel1 is currently fixed.
        /// </summary>
        private void buttonSpecLeftRightClicked()
        {
            mySplitContainerDistributionFinder.SuspendLayout();

            if (mySplitContainerDistributionFinder.FixedPanel == FixedPanel.None)
            {
                mySplitContainerDistributionFinder.FixedPanel       = FixedPanel.Panel1;
                mySplitContainerDistributionFinder.IsSplitterFixed  = true;

                // Saved before the distance changes, so expanding can put the splitter back.
                _widthLeftPaneSplitter = mySplitContainerDistributionFinder.SplitterDistance;

                // The header's preferred height is used as the collapsed width, because the header
                // is moved to the right edge and then runs vertically.
                int widthAppearAsCollapsed  = kryptonHeaderGroupLeftPane.PreferredSize.Height;

                mySplitContainerDistributionFinder.Panel1MinSize    = widthAppearAsCollapsed;
                mySplitContainerDistributionFinder.SplitterDistance = widthAppearAsCollapsed;

                // Putting the header on the right and the button on the near edge keeps the expand
                // arrow visible in the narrow strip.
                kryptonHeaderGroupLeftPane.HeaderPositionPrimary                        = VisualOrientation.Right;
                kryptonHeaderGroupLeftPane.ButtonSpecs[0].Edge                          = PaletteRelativeEdgeAlign.Near;
            }

            else
            {
                mySplitContainerDistributionFinder.FixedPanel       = FixedPanel.None;
                mySplitContainerDistributionFinder.IsSplitterFixed  = false;
                // 100 is the minimum width an expanded left pane may have.
                mySplitContainerDistributionFinder.Panel1MinSize    = 100;
                mySplitContainerDistributionFinder.SplitterDistance = _widthLeftPaneSplitter;

                kryptonHeaderGroupLeftPane.HeaderPositionPrimary                        = VisualOrientation.Top;
                kryptonHeaderGroupLeftPane.ButtonSpecs[0].Edge                          = PaletteRelativeEdgeAlign.Far;
            }

            mySplitContainerDistributionFinder.ResumeLayout();
        }

        /// <summary>
        /// Clicking on the Right Side's <, >
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnGroupRightPaneLeftRight(object sender, EventArgs e)
        {
            // Collapses the right pane against the far edge: Panel2 stays fixed while the splitter
            // is pushed right.
            mySplitContainerChartAndStatistics.SuspendLayout();

            if (mySplitContainerChartAndStatistics.FixedPanel == FixedPanel.None)
            {
                mySplitContainerChartAndStatistics.FixedPanel              = FixedPanel.Panel2;
                mySplitContainerChartAndStatistics.IsSplitterFixed         = true;

                // Saved before moving, so the expand branch can restore the earlier split.
                _widthRightPaneSplitter = mySplitContainerChartAndStatistics.SplitterDistance;

                // Moving the splitter by the pane width minus the header thickness leaves Panel2
                // about one header thick; with the designer sizes 464 wide and a header of 22, the
                // distance grows from 359 to 801.
                int newDistance = kryptonHeaderGroupRightPane.Width - kryptonHeaderGroupRightPane.PreferredSize.Height;
                int panel2MinSize = kryptonHeaderGroupRightPane.PreferredSize.Height;

                mySplitContainerChartAndStatistics.Panel2MinSize         = panel2MinSize;
                mySplitContainerChartAndStatistics.SplitterDistance = mySplitContainerChartAndStatistics.SplitterDistance + newDistance;
                
                kryptonHeaderGroupRightPane.HeaderPositionPrimary      = VisualOrientation.Right;
                kryptonHeaderGroupRightPane.ButtonSpecs[0].Edge        = PaletteRelativeEdgeAlign.Near;
            }

            else
            {
                mySplitContainerChartAndStatistics.FixedPanel           = FixedPanel.None;
                mySplitContainerChartAndStatistics.IsSplitterFixed      = false;
                // Expanded, the right pane may shrink no narrower than 100 pixels.
                mySplitContainerChartAndStatistics.Panel2MinSize        = 100;
                mySplitContainerChartAndStatistics.SplitterDistance     = _widthRightPaneSplitter;

                kryptonHeaderGroupRightPane.HeaderPositionPrimary      = VisualOrientation.Top;
                kryptonHeaderGroupRightPane.ButtonSpecs[0].Edge        = PaletteRelativeEdgeAlign.Far;
            }

            mySplitContainerChartAndStatistics.ResumeLayout();
        }
        #endregion

        public MyBoxPlotUserControl GetBoxPlotChartUserControl()
        {
            return myBoxPlotDataChart;
        }

        public MyHistogramChartUserControl GetHistorgramChartUserControl()
        {
            return myHistogramChart;
        }

        /// <summary>
        /// Same control as the histogram getter: the CDF is the histogram chart with CDFMode
        /// switched on.
        /// </summary>
        public MyHistogramChartUserControl GetCDFChartUserControl()
        {
            return myHistogramChart;
        }

        public KryptonDataGridView GetStatisticsDataGridView()
        {
            return kryptonDataGridViewDataTabStat;
        }

        public KryptonComboBox GetChartTypeComboBoxControl()
        {
            return kryptonComboDistributionChartType;
        }

        public KryptonComboBox GetWhiskersPercentitlesComboBoxControl()
        {
            return kryptonComboWPercentiles;
        }

        public KryptonLabel GetObservationsLabel()
        {
            return labelObservations;
        }

        public KryptonButton GetFilterOutliersButton()
        {
            return kryptonButtonFilterOutliers;
        }

        public KryptonTextBox GetHistogramBinTextBox()
        {
            return kryptonHistogramBin;
        }

        public KryptonComboBox GetBinOptionComboBox()
        {
            return comboBinOptions;
        }

        public KryptonCheckBox GetSampleCheckBox()
        {
            return checkSample;
        }

        public KryptonCheckBox GetLogNormalCheckBox()
        {
            return checkLogNormal;
        }

        public KryptonCheckBox GetNormalCheckBox()
        {
            return checkNormal;
        }

        public KryptonCheckBox GetTriangularCheckBox()
        {
            return checkTriangular;
        }

        private void Workspace_OnDistributionDataGridViewDataSourceChanged(object sender, EventArgs e)
        {
            // Set data source for Statistics Data Grid View
            kryptonDataGridViewDataTabStat.DataSource = ApplicationSpace.Workspace.DistributionDataTable;
        }

        private void Workspace_OnRibbonBarHomeTabOptionsChanged(object sender, EventArgs e)
        {
            UpdateContext();
        }

        /// <summary>
        /// Reacts to the ribbon's Create Finding button only when the grid last highlighted on the
        /// active dockable page is this statistics grid; the dictionary lookup expects an entry for
        /// that page name.
        /// </summary>
        private void Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged(object sender, EventArgs e)
        {
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked)
            {
                string activePageName = ApplicationSpace.MainForm.GetKryptonDockableWorkspace().ActivePage.UniqueName;
                if (ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[activePageName].Name == kryptonDataGridViewDataTabStat.Name)
                {
                    // Sender and arguments are passed as null, because the handler reads the
                    // selected grid cell and needs neither.
                    mnuCreateDataFinding_Click(null, null);
                }
            }
        }

        /// <summary>
        /// Selects a statistics cell by row label and column name, such as "Mean" and "Data", by
        /// replaying a left mouse click on it.
        /// </summary>
        public void SelectCell(string rowName, string columnName)
        {
            int rowIdx = -1;
            foreach (DataGridViewRow dgvr in kryptonDataGridViewDataTabStat.Rows)
            {
                // Matches against the text in the "Statistics" column, which GenerateStatDataTable
                // fills with the row labels.
                if (dgvr.Cells["Statistics"].Value.ToString() == rowName)
                {
                    rowIdx = dgvr.Index;
                    break;
                }
            }

            // A label that is not found leaves rowIdx at -1, so this throws.
            if ((rowIdx < 0) || (rowIdx >= kryptonDataGridViewDataTabStat.Rows.Count))
                throw new Exception("Invalid row number, either too big or too small");

            int colIdx = kryptonDataGridViewDataTabStat.Columns[columnName].Index;

            // A single left click, so CellMouseDown takes its select branch rather than opening
            // the context menu.
            MouseEventArgs me = new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0);
            DataGridViewCellMouseEventArgs dgvcme = new DataGridViewCellMouseEventArgs(colIdx, rowIdx, 0, 0, me);
            kryptonDataGridViewDataTabStat_CellMouseDown(kryptonDataGridViewDataTabStat, dgvcme);
            // MouseUp is replayed too, so the Create Finding button state is recomputed for the
            // new selection just as after a real click.
            kryptonDataGridViewDataTabStat_CellMouseUp(kryptonDataGridViewDataTabStat, dgvcme);
        }

        private void Workspace_OnAddFinding(object sender, EventArgs e)
        {
            // Writes the workspace's current finding content into this grid.
            ApplicationSpace.Workspace.FindingContent.FillDataGridViewControl(kryptonDataGridViewDataTabStat, null);
        }

        private void Workspace_OnPushFindingToControls(object sender, EventArgs e)
        {
            PushFindingToDataGridControl();
        }

        private void Workspace_OnPostAddFindingEquation(object sender, EventArgs e)
        {
            // Clears series index 0 of both charts.
            ClearControls();
        }

        private void ClearControls()
        {
            GlobalDefinitions.ClearChart(myBoxPlotDataChart.GetChart(), 0);
            GlobalDefinitions.ClearChart(myHistogramChart.GetChart(), 0);
        }
        
        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.EvroRixMessageBox == null)
                return;

            // Replacement goes ahead only when the question came from this control's replace
            // action and the user answered Yes.
            if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.ReplaceDistributionFinding &&
                ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes &&
                ApplicationSpace.SaveFindingForm.CurrentControl == GlobalDefinitions.ApplicationControls.DistributionFinder)
            {
                // Replace the last pushed data finding content
                m_newFindingContent.Id = ApplicationSpace.Workspace.LastPushedFindingContent.Id;
                // The new content first takes over the old content's Id, so after the old content
                // is removed and the new one added, the finding keeps the same Id for this entry.
                ApplicationSpace.Workspace.ProjectFindings.RemoveFindingContent(ApplicationSpace.Workspace.LastPushedFindingContent);

                Finding finding = ApplicationSpace.Workspace.GetFinding(m_newFindingContent.FindingId);
                ApplicationSpace.Workspace.AddFindingContent(finding, m_newFindingContent);
            }
        }

        /// <summary>
        /// Runs after the shared save dialog closes; it acts only on OK for a dialog opened from
        /// this control.
        /// </summary>
        private void SaveFindingForm_OnSaveFindingFormButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.SaveFindingForm.DialogResult == DialogResult.OK &&
                ApplicationSpace.SaveFindingForm.CurrentControl == GlobalDefinitions.ApplicationControls.DistributionFinder)
            {
                if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Create)
                {
                    // Create adds the content at once; Replace only asks for confirmation here,
                    // and the actual swap happens in EvroRixMessageBox_OnMessageBoxButtonClicked.
                    ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.SaveFindingForm.Finding, ApplicationSpace.SaveFindingForm.FindingContent);
                }

                else if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Replace)
                {
                    ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.ReplaceDistributionFinding;
                    ApplicationSpace.EvroRixMessageBox.Show("Are you sure to replace the current finding?", "Replace Finding", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                }
            }
        }

        /// <summary>
        /// Public so that SelectCell can replay clicks through it; a null sender is ignored.
        /// </summary>
        public void kryptonDataGridViewDataTabStat_CellMouseDown(Object sender, DataGridViewCellMouseEventArgs e)
        {
            if (sender == null)
                return;

            KryptonDataGridView kdgv        = sender as KryptonDataGridView;
            // The grid is recorded as last highlighted before the index check, so a click on a
            // header still counts; the ribbon handler above relies on this record.
            GlobalDefinitions.SetLastHighlightedDGV("Distribution Finder", kdgv);
            GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(this, kdgv);

            // Negative indices mean a header cell, which gets no menu and no selection.
            if (e.RowIndex < 0 || e.ColumnIndex < 0)
                return;

            if (e.Button == MouseButtons.Right)
            {
                // The shared menu strip is cleared each time and rebuilt for this grid.
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();

                // Finding entries are offered only for a single numeric cell in the "Data" column;
                // while a finding is being replaced the entry becomes Replace, and it is left out
                // for cost object findings.
                if (CanCreateFinding(kdgv))
                {
                    if (ApplicationSpace.Workspace.IsReplacingFinding())
                    {
                        // Do not allow replacing data finding here for cost object finding
                        if (!ApplicationSpace.Workspace.IsCostObjectFinding())
                        {
                            ToolStripMenuItem mnuRepDataFinding = new ToolStripMenuItem("Replace Data Finding");
                            mnuRepDataFinding.Click += new EventHandler(mnuReplaceDataFinding_Click);
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuRepDataFinding });
                        }
                    }

                    else
                    {
                        ToolStripMenuItem mnuCreateDataFinding = new ToolStripMenuItem("Create Data Finding");
                        mnuCreateDataFinding.Click += new EventHandler(mnuCreateDataFinding_Click);
                        ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCreateDataFinding });
                    }
                }

                // Copy entries are added whether or not a finding can be made.
                ToolStripMenuItem mnuCopy = new ToolStripMenuItem("Copy");
                mnuCopy.Click += new EventHandler(mnuCopy_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCopy });

                ToolStripMenuItem mnuCopyWithHeader = new ToolStripMenuItem("Copy With Header");
                mnuCopyWithHeader.Click += new EventHandler(mnuCopyWithHeader_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCopyWithHeader });

                // The menu is only shown when the application owner is EvroRix; otherwise it is
                // built but not displayed.
                if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                {
                    System.Drawing.Point point = kdgv.PointToClient(System.Windows.Forms.Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(kdgv, point);
                }
            }

            else
            {
                // Any non-right button selects the clicked cell.
                GlobalDefinitions.SelectDataGridViewCell(kdgv, e.RowIndex, e.ColumnIndex, false);
            }
        }

        /// <summary>
        /// Builds replacement content from the one selected cell and opens the save dialog in
        /// Replace mode.
        /// </summary>
        private void mnuReplaceDataFinding_Click(object sender, EventArgs e)
        {
            if (kryptonDataGridViewDataTabStat.SelectedCells.Count != 1)
                return;

            // The menu is only added when CanCreateFinding holds, which means this cell sits in
            // the "Data" column and its value parses as a number that is not NaN.
            DataGridViewCell dgvc = kryptonDataGridViewDataTabStat.SelectedCells[0];

            // Create temporary Data Finding Content Object
            m_newFindingContent                             = new FindingContent(ApplicationSpace.Workspace.FindingContent.FindingId);
            m_newFindingContent.Name                        = "Distribution - " + ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            m_newFindingContent.ColumnName                  = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            m_newFindingContent.Value                       = (double)dgvc.Value;
            m_newFindingContent.Method                      = GlobalDefinitions.FindingMethodDict["Distribution"];
            // Type is the row label from the "Statistics" column, for example "Median".
            m_newFindingContent.Type                        = dgvc.OwningRow.Cells["Statistics"].FormattedValue.ToString();
            m_newFindingContent.RSquare                     = null;
            
            // Standard deviation is always taken from the "Standard Deviation" row's "Data" cell,
            // whichever statistic was picked.
            DataGridViewRow stdRow                          = GlobalDefinitions.GetRow(kryptonDataGridViewDataTabStat, "Statistics", "Standard Deviation");
            if (stdRow == null)
                throw new Exception("Missing Standard Deviation Row!!!");

            m_newFindingContent.StdEOrStdD                  = (double)stdRow.Cells["Data"].Value;

            // The dialog works on a copy of the existing finding.
            ApplicationSpace.SaveFindingForm.Finding         = ApplicationSpace.Workspace.GetFinding(m_newFindingContent.FindingId).Copy();
            ApplicationSpace.SaveFindingForm.FindingContent  = m_newFindingContent;
            ApplicationSpace.SaveFindingForm.FindingActionEnum = GlobalDefinitions.FindingActionEnum.Replace;

            ApplicationSpace.SaveFindingForm.CurrentControl  = GlobalDefinitions.ApplicationControls.DistributionFinder;
            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        /// <summary>
        /// Builds new finding content from the one selected cell and opens the save dialog in
        /// Create mode.
        /// </summary>
        private void mnuCreateDataFinding_Click(object sender, EventArgs e)
        {
            if (kryptonDataGridViewDataTabStat.SelectedCells.Count != 1)
                return;

            DataGridViewCell dgvc = kryptonDataGridViewDataTabStat.SelectedCells[0];

            Finding finding = new Finding();
            // If the ribbon has a finding selected, the new content joins that finding by taking
            // its Id; otherwise the new Finding keeps whatever Id it was constructed with.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId != Guid.Empty)
            {
                finding.Id  = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId;
            }

            FindingContent newFindingContent     = new FindingContent(finding.Id);
            newFindingContent.Name                  = "Distribution - " + ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            newFindingContent.ColumnName            = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            newFindingContent.Value                 = (double)dgvc.Value;
            newFindingContent.Method                = GlobalDefinitions.FindingMethodDict["Distribution"];
            newFindingContent.Type                  = dgvc.OwningRow.Cells["Statistics"].FormattedValue.ToString();
            newFindingContent.RSquare               = null;

            // As with replace, a missing "Standard Deviation" row aborts with an exception before
            // the dialog opens.
            DataGridViewRow stdRow               = GlobalDefinitions.GetRow(kryptonDataGridViewDataTabStat, "Statistics", "Standard Deviation");
            if (stdRow == null)
                throw new Exception("Missing Standard Deviation Row!!!");

            newFindingContent.StdEOrStdD    = (double)stdRow.Cells["Data"].Value;

            ApplicationSpace.SaveFindingForm.Finding         = finding;
            ApplicationSpace.SaveFindingForm.FindingContent  = newFindingContent;
            ApplicationSpace.SaveFindingForm.FindingActionEnum = GlobalDefinitions.FindingActionEnum.Create;
            ApplicationSpace.SaveFindingForm.CurrentControl  = GlobalDefinitions.ApplicationControls.DistributionFinder;
            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        private void mnuCopy_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewDataTabStat, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }

        private void mnuCopyWithHeader_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewDataTabStat, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }

        /// <summary>
        /// Full refresh after ribbon options change; the order below matters because later steps
        /// read what earlier ones produce.
        /// </summary>
        private void UpdateContext()
        {
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;

            // Emptied first so the refill below starts from no items and no selection.
            ResetComboBoxDVControls();

            m_dataLogic.ResetMemberVariables();

            m_dataLogic.UpdateMemberVariables();
            FillDependentVariablesComboBoxControl();

            // Setting SelectedItem fires kryptonComboBoxDV_SelectedIndexChanged, which writes back
            // only when the name differs, so no new refresh is set off.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName.Length > 0)
                kryptonComboBoxDV.SelectedItem = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;

            labelObservations.Text = "Observations: " + m_dataLogic.PointCount.ToString();
            
            UpdateBoxPlot();
            UpdateBoxPlotSettings();
            // The statistics table must exist before AddDistributionGridData extends it, and the
            // histogram must update before its Bins is read.
            UpdateStatisticsDataGridView();
            UpdateHistogram();

            // The bin count the histogram chose for the new data.
            m_previousBin                                   = myHistogramChart.Bins;

            // Put missing columns
            m_binsOptionChanging        = true;
            // With the guard set, the text box shows the count without switching the bin option to
            // "Custom" and without TextChanged applying it again.
            SetHistogramBin(m_previousBin);
            m_binsOptionChanging        = false;
            // Works on the grid's current DataSource, which is only bound once the workspace has
            // raised its data source changed event.
            AddDistributionGridData();

            // Set the format in the datagridview according to the current format options
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewDataTabStat, ApplicationSpace.ApplicationOptions.Decimal);

            // The check boxes are resynced from the freshly updated histogram.
            HandleCheckBoxStates();

            ShowHideControls();
        }

        /// <summary>
        /// The grid is hidden when no column is selected; the dependent variable combo is enabled
        /// only for a licensed app whose grid option is All or NonText.
        /// </summary>
        private void ShowHideControls()
        {
            // Handle DataGridView Visibility
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == "")
                kryptonDataGridViewDataTabStat.Visible          = false;
            else
                kryptonDataGridViewDataTabStat.Visible          = true;

            // Handle controls enable or disable (licensed or not)
            // If NOT Licensed, disable the control 
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.All ||
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.NonText)
            {
                if (ApplicationSpace.IsLicensed)
                    kryptonComboBoxDV.Enabled                   = true;
                else
                    kryptonComboBoxDV.Enabled                   = false;
            }

            else
            {
                kryptonComboBoxDV.Enabled                       = false;
            }
        }
        
        /// <summary>
        /// Only columns in the project's complete, not-all-same numeric list are offered.
        /// </summary>
        private void FillDependentVariablesComboBoxControl()
        {
            kryptonComboBoxDV.Items.Clear();

            // Fill up the combobox control with the appropriate data
            foreach (string dependentVariableCompleteNotAllSameColumnName in ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList)
            {
                kryptonComboBoxDV.Items.Add(dependentVariableCompleteNotAllSameColumnName);
            }
        }

        /// <summary>
        /// The selection is cleared before the items so the combo never points at a removed item.
        /// </summary>
        private void ResetComboBoxDVControls()
        {
            kryptonComboBoxDV.SelectedIndex = -1;
            kryptonComboBoxDV.Items.Clear();
        }

        /// <summary>
        /// Copies check and enable flags from the histogram chart into the four check boxes; the
        /// Sample box follows the CDFData series in CDF mode and the Histogram series otherwise.
        /// </summary>
        private void HandleCheckBoxStates()
        {
            if (myHistogramChart.CDFMode)
            {
                // Setting Checked fires the CheckedChanged handlers, which write the same value
                // back to the chart.
                checkSample.Checked = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.CDFData);
                checkSample.Enabled = myHistogramChart.GetCheckBoxEnabled(MyHistogramChartUserControl.DistributionType.CDFData);
            }

            else
            {
                checkSample.Checked = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Histogram);
                checkSample.Enabled = myHistogramChart.GetCheckBoxEnabled(MyHistogramChartUserControl.DistributionType.Histogram);
            }

            checkLogNormal.Checked      = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.LogNormal);
            checkLogNormal.Enabled      = myHistogramChart.GetCheckBoxEnabled(MyHistogramChartUserControl.DistributionType.LogNormal);

            checkTriangular.Checked     = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Triangular);
            checkTriangular.Enabled     = myHistogramChart.GetCheckBoxEnabled(MyHistogramChartUserControl.DistributionType.Triangular);
            
            checkNormal.Checked         = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Normal);
            checkNormal.Enabled         = myHistogramChart.GetCheckBoxEnabled(MyHistogramChartUserControl.DistributionType.Normal);
        }

        private void UpdateBoxPlot()
        {
            myBoxPlotDataChart.UpdateContext();
        }

        /// <summary>
        /// Fills the whisker combo only while it is empty, so later refreshes keep the user's
        /// choice; setting SelectedIndex fires the whisker handler and sets the chart's percentile.
        /// </summary>
        private void UpdateBoxPlotSettings()
        {
            if (kryptonComboWPercentiles.Items.Count == 0)
            {
                kryptonComboWPercentiles.Items.AddRange(m_whiskerOptions);

                if (m_whiskerSelectedIndex == -1)
                    m_whiskerSelectedIndex = 0;

                kryptonComboWPercentiles.SelectedIndex = m_whiskerSelectedIndex;
            }
        }

        private void UpdateHistogram()
        {
            // Marks the data as changed before asking the chart to refresh.
            myHistogramChart.DataChanged = true;
            myHistogramChart.UpdateContext();
        }

        /// <summary>
        /// Rebuilds the statistics table for the selected column and publishes it to the workspace.
        /// </summary>
        private void UpdateStatisticsDataGridView()
        {
            // Clear the source data
            ResetMemberVariables();

            // Load the source data of the selected column
            UpdateMemberVariables();

            // No usable column: the workspace table is set to null and no statistics are computed.
            if (m_sourceMatrix == null)
            {
                ApplicationSpace.Workspace.DistributionDataTable            = null;
                return;
            }

            DescriptiveAnalysis da = new DescriptiveAnalysis();
            // DescriptiveAnalysis learns from jagged input, so the matrix is converted; its one
            // column becomes Measures[0].
            da.Learn(m_sourceMatrix.ToJagged());

            ApplicationSpace.Workspace.DistributionDataTable           = GenerateStatDataTable(da);

            // When no rows are on screen the settings splitter is set to 60% of the height, for
            // example 208 for a 347 pixel container.
            if (kryptonDataGridViewDataTabStat.DisplayedRowCount(true) == 0)
                mySplitContainerDistributionFinderSettings.SplitterDistance = (int)(mySplitContainerDistributionFinderSettings.Size.Height * 0.6);
        }

        /// <summary>
        /// Adds "LogNormal", "Normal" and "Triangular" columns once each, checking for them so
        /// repeated refreshes do not add duplicates, then has the histogram fill them.
        /// </summary>
        private void AddDistributionGridData()
        {
            DataTable dataTable = (DataTable)kryptonDataGridViewDataTabStat.DataSource;

            if (dataTable != null)
            {
                if (dataTable.Columns.IndexOf("LogNormal") < 0)
                    dataTable.Columns.Add("LogNormal", typeof(System.Double));

                if (dataTable.Columns.IndexOf("Normal") < 0)
                    dataTable.Columns.Add("Normal", typeof(System.Double));

                if (dataTable.Columns.IndexOf("Triangular") < 0)
                    dataTable.Columns.Add("Triangular", typeof(System.Double));

                myHistogramChart.PopulateGridData(ref dataTable);
            }
        }

        /// <summary>
        /// Restores the cell selection stored in the current finding for this grid, keyed by the
        /// grid's Name.
        /// </summary>
        private void PushFindingToDataGridControl()
        {
            FindingContent findingContent = ApplicationSpace.Workspace.FindingContent;

            // Nothing is restored while the grid has no data or the finding has nothing stored for
            // it.
            if (kryptonDataGridViewDataTabStat.DataSource == null)
                return;

            if (!findingContent.DataGridViewControlDict.ContainsKey(kryptonDataGridViewDataTabStat.Name))
                return;

            DataGridViewControl dataGridViewControl = findingContent.DataGridViewControlDict[kryptonDataGridViewDataTabStat.Name];
            if (dataGridViewControl == null)
                return;

            kryptonDataGridViewDataTabStat.ClearSelection();

            foreach (DataGridViewControl.SelectedCellClass scc in dataGridViewControl.SelectedCells.SelectedCellList)
            {
                DataGridViewCell cell = null;
                // Stored indices can fall outside the current table; such cells are skipped and
                // the rest are still selected.
                try
                {
                    cell = kryptonDataGridViewDataTabStat.Rows[scc.RowIndex].Cells[scc.ColumnIndex];
                }

                catch (Exception)
                {

                }

                if (cell != null)
                    cell.Selected = true;
            }
        }

        /// <summary>
        /// The Sample box drives a different series depending on mode: CDFData in CDF mode,
        /// Histogram otherwise.
        /// </summary>
        private void checkSample_CheckedChanged(object sender, EventArgs e)
        {
            if (myHistogramChart.CDFMode)
                myHistogramChart.SetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.CDFData, checkSample.Checked);
            else
                myHistogramChart.SetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Histogram, checkSample.Checked);
        }

        private void checkLogNormal_CheckedChanged(object sender, EventArgs e)
        {
            myHistogramChart.SetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.LogNormal, checkLogNormal.Checked);
        }

        private void checkNormal_CheckedChanged(object sender, EventArgs e)
        {
            myHistogramChart.SetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Normal, checkNormal.Checked);
        }

        private void checkTriangular_CheckedChanged(object sender, EventArgs e)
        {
            myHistogramChart.SetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Triangular, checkTriangular.Checked);
        }

        /// <summary>
        /// Index 0 ("Custom") is ignored, because custom counts come from the text box.
        /// </summary>
        private void comboBinOptions_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (comboBinOptions.SelectedIndex == 0)
                return;

            // The guard keeps the text box update below from being taken as a custom entry that
            // would switch the combo back to index 0.
            m_binsOptionChanging = true;
            myHistogramChart.BinsOptions = comboBinOptions.SelectedIndex;
            // The chart has already worked out Bins from the chosen rule; this shows it in the
            // text box and redraws.
            SetHistogramBin(myHistogramChart.Bins);
            m_binsOptionChanging = false;
        }

        #region Dependent Variable Control Methods

        private void kryptonDataGridViewDataTabStat_KeyDown(object sender, KeyEventArgs e)
        {
            // Delegates the Ctrl+C check to the shared helper.
            GlobalDefinitions.CtrlCPressed((KryptonDataGridView)sender);
        }

        private void kryptonComboBoxDV_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Null while the combo is being cleared or refilled.
            if (kryptonComboBoxDV.SelectedItem == null)
                return;

            System.Windows.Forms.Cursor.Current  = System.Windows.Forms.Cursors.WaitCursor;
            
            string selectedColumnName = kryptonComboBoxDV.SelectedItem.ToString();

            // Writing only when the name differs keeps UpdateContext's own selection from setting
            // off another refresh.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName != selectedColumnName)
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName         = selectedColumnName;
                // Assigning the options object back to the workspace property runs its setter
                // again with the updated column name.
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions                            = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
            }
        }

        private void kryptonComboBoxDV_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // Fires only when the user commits a choice, not when code sets the selection, so only
            // a user pick clears the selected row id.
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId = Guid.Empty;
        }
        #endregion

        private void kryptonDataGridViewDataTabStat_Enter(object sender, EventArgs e)
        {
            KryptonDataGridView kdgv        = sender as KryptonDataGridView;
            EnableCreateFindingIfPossible(kdgv);
        }

        /// <summary>
        /// Leaving the grid always disables the ribbon's Create Finding button; the self-assignment
        /// pushes the changed options through the workspace property.
        /// </summary>
        private void kryptonDataGridViewDataTabStat_Leave(object sender, EventArgs e)
        {
            if (ApplicationSpace.Workspace != null)
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonEnabled   = false;
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions                              = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions;
            }
        }

        /// <summary>
        /// Enables or disables the ribbon's Create Finding button for the grid's current selection.
        /// </summary>
        private void EnableCreateFindingIfPossible(KryptonDataGridView kdgv)
        {
            bool bCanCreateFinding                          = CanCreateFinding(kdgv);
            ApplicationSpace.Workspace.EnableDisableCreateFindingButton(bCanCreateFinding);
        }

        /// <summary>
        /// True only for a licensed app with exactly one selected cell, sitting in the "Data"
        /// column and holding text that parses as a non-NaN double.
        /// </summary>
        private bool CanCreateFinding(KryptonDataGridView kdgv)
        {
            if (kdgv == null || !ApplicationSpace.IsLicensed)
                return false;

            int cellCount                                   = kdgv.GetCellCount(DataGridViewElementStates.Selected);

            int selectedColumnIndex                         = -1;
            string selectedColumnName                       = "";
            string selectedCellValue                        = "";

            // With zero or several cells selected the name and value stay empty, so the test below
            // fails.
            if (cellCount == 1)
            {
                selectedColumnIndex                         = kdgv.SelectedCells[0].ColumnIndex;
                selectedColumnName                          = kdgv.Columns[selectedColumnIndex].Name;
                selectedCellValue                           = kdgv.SelectedCells[0].Value.ToString();
            }

            double value                                    = 0;
            bool convert                                    = double.TryParse(selectedCellValue, out value);

            // For example the "Mean" row's Data cell holding 12.5 passes, while a cell in the
            // "Statistics" or "Normal" column fails on the column name.
            if ((selectedColumnName == "Data") && (selectedCellValue != "") && convert && !double.IsNaN(value))
                return true;

            return false;
        }

        /// <summary>
        /// Public so SelectCell can replay it; recomputes the Create Finding button state after any
        /// click.
        /// </summary>
        public void kryptonDataGridViewDataTabStat_CellMouseUp(Object sender, DataGridViewCellMouseEventArgs e)
        {
            KryptonDataGridView kdgv        = sender as KryptonDataGridView;
            EnableCreateFindingIfPossible(kdgv);
        }

        /// <summary>
        /// Reapplies the decimal format after a column header click.
        /// </summary>
        private void kryptonDataGridViewDataTabStat_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            // Set the format in the datagridview according to the current format options
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewDataTabStat, ApplicationSpace.ApplicationOptions.Decimal);
        }

        /// <summary>
        /// A format change reaches the grid and the axis labels of both charts.
        /// </summary>
        private void ApplicationOptions_OnDataFormatChanged(object sender, EventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewDataTabStat, ApplicationSpace.ApplicationOptions.Decimal);

            myBoxPlotDataChart.SetChartAxisLabelStyle();
            myHistogramChart.SetChartAxisLabelStyle();
        }

        /// <summary>
        /// Builds a two-column table ("Statistics", "Data") from the first measure only, because
        /// the source matrix holds a single column; with no measures the table has no columns.
        /// </summary>
        private System.Data.DataTable GenerateStatDataTable(DescriptiveAnalysis sda)
        {
            System.Data.DataTable dataTable = new System.Data.DataTable();

            if (sda.Measures.Count > 0)
            {
                dataTable.Columns.Add("Statistics", typeof(string));
                dataTable.Columns.Add("Data", typeof(System.Double));

                Dictionary<string, double> statDic = new Dictionary<string, double>();
                statDic.Add("Min", sda.Measures[0].Min);
                statDic.Add("Max", sda.Measures[0].Max);
                // Quartiles come from GetValueByPercentage's interpolation over the sorted array,
                // not from the analysis object.
                statDic.Add("25%", GetValueByPercentage(0.25));
                statDic.Add("75%", GetValueByPercentage(0.75));
                statDic.Add("Mean", sda.Measures[0].Mean);
                statDic.Add("Median", sda.Measures[0].Median);
                statDic.Add("Mode", sda.Measures[0].Mode);
                statDic.Add("Standard Deviation", sda.Measures[0].StandardDeviation);
                // Computed by the shared helper from the standard deviation and mean.
                statDic.Add("Coefficient of Variation", GlobalDefinitions.GetCoefficientOfVariation(sda.Measures[0].StandardDeviation, sda.Measures[0].Mean));

                foreach (KeyValuePair<string, double> kvp in statDic)
                {
                    dataTable.Rows.Add(new object[] { kvp.Key, kvp.Value });
                }
            }
            return dataTable;
        }

        /// <summary>
        /// Linear interpolation over the sorted values at a 1-based rank; returns 0 for a null or
        /// empty array and the only value for one element.
        /// </summary>
        private double GetValueByPercentage(double percentage)
        {
            double result = 0.0;

            if (m_sortedOneDimensionalArray == null)
                return result;

            int len = m_sortedOneDimensionalArray.Length;
            if (len == 0)
                return result;

            if (len == 1)
                return m_sortedOneDimensionalArray[0];

            // Rank r = p * (n - 1) + 1. For [1, 2, 3, 4] and p = 0.25: r = 1.75, ri = 1, m = 0.75,
            // result 1 + 0.75 * (2 - 1) = 1.75; p = 0 gives the minimum.
            double r = percentage * (double)(len - 1) + 1;
            int ri = (int)r;
            double m = r - ri;
            // For p below 1, ri is at most n - 1, so both ri - 1 and ri are valid indices.
            return m_sortedOneDimensionalArray[ri - 1] + m * (m_sortedOneDimensionalArray[ri] - m_sortedOneDimensionalArray[ri - 1]);
        }

        /// <summary>
        /// Loads the selected column into the two fields; on early exit the fields keep the nulls
        /// set by ResetMemberVariables, and the grid is unbound.
        /// </summary>
        private void UpdateMemberVariables()
        {
            System.Data.DataTable dataTable = ApplicationSpace.Workspace.DataGridDataTable;
            if (dataTable == null || ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == "" || !dataTable.Columns.Contains(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName))
            {
                kryptonDataGridViewDataTabStat.DataSource = null;
                return;
            }

            // Only float-typed columns are analysed; other types unbind the grid as well.
            if (!GlobalDefinitions.IsFloatType(dataTable.Columns[ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName].DataType))
            {
                kryptonDataGridViewDataTabStat.DataSource = null;
                return;
            }

            m_sourceMatrix                                  = ApplicationSpace.Workspace.DistributionEngine.GetSourceMatrix(dataTable, ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName);
            // The sorted array is derived from the matrix just loaded, so the two always describe
            // the same column.
            m_sortedOneDimensionalArray                     = ApplicationSpace.Workspace.DistributionEngine.GetSortedOneDimensionalArray(m_sourceMatrix);
        }

        private void ResetMemberVariables()
        {
            m_sourceMatrix                                  = null;
            m_sortedOneDimensionalArray                     = null;
        }

        // Changes controls value according to the new combo box option selected
        private void SetHistogramBin(int bins)
        {
            // Counts of 0 or less are ignored, for example the histogram's designer default of 0.
            if (bins > 0)
            {
                kryptonHistogramBin.Text = bins.ToString();

                // A count that did not come from an option change is a user entry, so it is
                // applied to the chart and the bin combo switches to "Custom" (index 0).
                if (!m_binsOptionChanging)
                {
                    myHistogramChart.Bins = bins;
                    // This fires comboBinOptions_SelectedIndexChanged, which returns at once for
                    // index 0.
                    comboBinOptions.SelectedIndex = 0;
                    myHistogramChart.BinsOptions = comboBinOptions.SelectedIndex;
                }

                // Redraws the histogram with the count in both paths.
                myHistogramChart.OnBinsChanged();
            }
        }

        /// <summary>
        /// flag shows or hides the histogram and its settings; in CDF mode (bCDF) the bin controls
        /// stay hidden because they do not apply.
        /// </summary>
        private void ToggleHistogramControls(bool flag, bool bCDF)
        {
            myHistogramChart.Visible    = flag;

            kryptonLabelBins.Visible    = flag && !bCDF;
            kryptonHistogramBin.Visible = flag && !bCDF;
            comboBinOptions.Visible     = flag && !bCDF;

            checkSample.Visible         = flag;
            checkLogNormal.Visible      = flag;
            checkNormal.Visible         = flag;
            checkTriangular.Visible     = flag;

            // A box whose series is checked but disabled is enabled here so it can still be
            // unchecked.
            if (flag)
            {
                checkSample.Checked = 
                    bCDF ? myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.CDFData) :
                    myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Histogram);

                checkLogNormal.Checked = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.LogNormal);
                if (checkLogNormal.Checked && !checkLogNormal.Enabled)
                    checkLogNormal.Enabled      = true;

                checkNormal.Checked = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Normal);
                if (checkNormal.Checked && !checkNormal.Enabled)
                    checkNormal.Enabled     = true;

                checkTriangular.Checked = myHistogramChart.GetCheckBoxChecked(MyHistogramChartUserControl.DistributionType.Triangular);
                if (checkTriangular.Checked && !checkTriangular.Enabled)
                    checkTriangular.Enabled     = true;
            }
        }

        /// <summary>
        /// The box plot, the whisker controls and Filter Outliers are shown or hidden together.
        /// </summary>
        private void ToggleBoxPlotControls(bool flag)
        {
            myBoxPlotDataChart.Visible          = flag;
            kryptonLabelWPercentiles.Visible    = flag;
            kryptonComboWPercentiles.Visible    = flag;
            kryptonButtonFilterOutliers.Visible = flag;
        }

        /// <summary>
        /// "Histogram" and "CDF" both use the histogram chart, with CDFMode told apart; anything
        /// else shows the box plot.
        /// </summary>
        private void kryptonComboDistributionChartType_SelectedIndexChanged(object sender, EventArgs e)
        {
            string sType    = kryptonComboDistributionChartType.SelectedItem.ToString();
            // The Sample box's caption changes with the mode: "Histogram" for the histogram and
            // "Data" for the CDF.
            string sSampleCheckVal = "Histogram";

            bool bCDF       = sType == "CDF";
            if (bCDF)
                sSampleCheckVal = "Data";

            if (sType == "Histogram"    ||
                bCDF
            )
            {
                // CDFMode is set before the toggle, which reads the checked state for the matching
                // mode.
                myHistogramChart.CDFMode = bCDF;

                checkSample.Text = sSampleCheckVal;
                ToggleHistogramControls(true, bCDF);
                ToggleBoxPlotControls(false);
            }

            else
            {
                ToggleBoxPlotControls(true);
                ToggleHistogramControls(false, false);
            }

            // Runs last, so the chart's enable flags have the final say over what
            // ToggleHistogramControls enabled.
            HandleCheckBoxStates();            
        }

        /// <summary>
        /// Applies a typed bin count; text written by code under the guard, empty text and
        /// non-integers are ignored.
        /// </summary>
        private void kryptonHistogramBin_TextChanged(object sender, EventArgs e)
        {
            if (m_binsOptionChanging)
                return;

            if (kryptonHistogramBin.Text == "")
                return;

            int bin;
            if (!int.TryParse(kryptonHistogramBin.Text, out bin))
                return;

            // Only counts from 2 to the chart's BinsMax are applied, so "1" is ignored and "12" is
            // taken only when BinsMax is at least 12.
            if (bin >= 2 && bin <= myHistogramChart.BinsMax)
            {
                SetHistogramBin(bin);
                m_previousBin = bin;
            }
        }

        /// <summary>
        /// Remembers the choice so the combo keeps it, and passes the percentile to the box plot.
        /// </summary>
        private void kryptonComboWPercentiles_SelectedIndexChanged(object sender, EventArgs e)
        {
            m_whiskerSelectedIndex = kryptonComboWPercentiles.SelectedIndex;

            // Set whisker percentile
            myBoxPlotDataChart.WhiskerPercentile = (3 - kryptonComboWPercentiles.SelectedIndex) * 5;
            // The box plot's statistics are redrawn for the new whisker percentile.
            myBoxPlotDataChart.UpdateStatChart();
        }

        /// <summary>
        /// Turns the whisker choice into value bounds and hands them to the workspace; it does
        /// nothing until column data is loaded.
        /// </summary>
        public void kryptonButtonFilterOutliers_Click(object sender, EventArgs e)
        {
            if (m_sortedOneDimensionalArray == null || m_sortedOneDimensionalArray.Length == 0)
                return;

            // Same mapping as the whisker combo as a fraction: index 1 gives lower 0.10 and upper
            // 0.90, index 2 gives 0.05 and 0.95.
            double lower    = (3 - kryptonComboWPercentiles.SelectedIndex) * 5 / 100.0;
            double upper    = 1.0 - lower;
			
            double minimum  = GetValueByPercentage(lower);
            double maximum  = GetValueByPercentage(upper);

            // Options are reset to defaults before the new bounds are written.
            ApplicationSpace.Workspace.DistributionFinderOptions.SetDefault();

            // With no ribbon column selected, the column of the main data grid's first selected
            // cell is used and written back to the ribbon options; this needs at least one
            // selected cell.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == "")
            {
                int selectedColumnIndex = ApplicationSpace.MainDataGridUserControl.GetDataGridView().SelectedCells[0].ColumnIndex;
                string selectedColumnName = ApplicationSpace.MainDataGridUserControl.GetDataGridView().Columns[selectedColumnIndex].Name;
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = selectedColumnName;
            }

            ApplicationSpace.Workspace.DistributionFinderOptions.SelectedColumnName   = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            ApplicationSpace.Workspace.DistributionFinderOptions.Minimum              = minimum;
            ApplicationSpace.Workspace.DistributionFinderOptions.Maximum              = maximum;
            // Assigning the options back to the workspace property runs its setter with the
            // filled-in bounds.
            ApplicationSpace.Workspace.DistributionFinderOptions                      = ApplicationSpace.Workspace.DistributionFinderOptions;
        }
    }
}
