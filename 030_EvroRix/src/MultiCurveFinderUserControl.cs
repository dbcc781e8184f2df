/*
 * Runs a multiple linear regression panel. The user picks one dependent column in a combo box and
 * checks independent columns in a list, and each accepted check runs the workspace's
 * MultiCurveFitEngine on a numeric-only copy of the main data table. The results fill three
 * read-only grids (summary, ANOVA, coefficients) and go, with the equation string, to the embedded
 * chart control. Most input arrives through workspace, option, message-box and save-form events
 * subscribed in the constructor; UpdateContext rebuilds the selectors, and ShowHideControls sets
 * visibility after each change. The ItemCheck handler is the only path into the calculation, and
 * m_singleIndenpendentVariableCheck gates it so a batch of checks runs the regression once.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using Accord.Statistics.Analysis;
using Accord.Statistics.Testing;
using ComponentFactory.Krypton.Toolkit;
using System.Windows.Forms;

namespace EvroRix
{
    public partial class MultiCurveFinderUserControl : EvroRixBaseControl
    {
        #region Events
        /// <summary>
        /// Builds the designer layout, hooks the header buttons and the application-wide events,
        /// then clears everything through SetDefaultValues. The control starts with empty selectors
        /// and hidden result tables until a context update fills them.
        /// </summary>
        public MultiCurveFinderUserControl()
        {
            InitializeComponent();
            // ButtonSpecs[0] is the only button spec the designer adds to each header group: the
            // left arrow on the regression group and the right arrow on the statistics group. Each
            // click toggles its panel between collapsed and restored.
            kryptonHeaderGroupRegression.ButtonSpecs[0].Click += OnGroupRegressionLeftRight;
            kryptonHeaderGroupMultiCurveStatistics.ButtonSpecs[0].Click += OnGroupMultiCurveStatisticsLeftRight;

            // These subscriptions are the control's inputs. Ribbon option changes rebuild the
            // selectors, finding events push saved selections in or out, the data-format change
            // reformats the grids, and the project-changed event resets the control when a project
            // closes.
            ApplicationSpace.Workspace.OnRibbonBarHomeTabOptionsChanged += new Workspace.RibbonBarHomeTabOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabOptionsChanged);
            ApplicationSpace.Workspace.OnRibbonBarHomeTabFindingGroupOptionsChanged += new Workspace.OnRibbonBarHomeTabFindingGroupOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged);
            ApplicationSpace.Workspace.OnDependencyFinderOptionsChanged += Workspace_OnDependencyFinderOptionsChanged;
            ApplicationSpace.Workspace.OnProjectChanged += new Workspace.ProjectChangedEventHandler(Workspace_OnProjectChanged);
            ApplicationSpace.ApplicationOptions.OnDataFormatChanged += new AppOptions.DataFormatChangedEventHandler(ApplicationOptions_OnDataFormatChanged);
            ApplicationSpace.Workspace.OnAddFinding += Workspace_OnAddFinding;
            ApplicationSpace.Workspace.OnPushFindingToControls += new Workspace.PushFindingToControlsEventHandler(Workspace_OnPushFindingToControls);
            ApplicationSpace.Workspace.OnPostAddFindingEquation += new Workspace.PostAddFindingEquationEventHandler(Workspace_OnPostAddFindingEquation);

            // The message box and the save-finding form are shared application objects. Their
            // button events reach every subscriber, so each handler below checks for itself
            // whether the event belongs to this finder.
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked += EvroRixMessageBox_OnMessageBoxButtonClicked;
            ApplicationSpace.SaveFindingForm.OnSaveFindingFormButtonClicked += new SaveFindingForm.SaveFindingFormButtonClickedEventHandler(SaveFindingForm_OnSaveFindingFormButtonClicked);

            // Runs last so the cleared state is applied to fully built controls; before any
            // project data exists, the combo box and checked list are empty and the result tables
            // hidden.
            SetDefaultValues();
        }

        /// <summary>
        /// Exposes the dependent-variable combo box so other parts of the application can read or
        /// set the selection directly.
        /// </summary>
        public KryptonComboBox GetDependentVariableComboBoxControl()
        {
            return comboBoxRegressionDependent;
        }

        /// <summary>
        /// Exposes the independent-variable checked list; checking an item through it still goes
        /// through checkedListBoxRegressionIndependent_ItemCheck and may run the regression.
        /// </summary>
        public KryptonCheckedListBox GetSIVCheckedListControl()
        {
            return this.checkedListBoxRegressionIndependent;
        }

        /// <summary>
        /// Exposes the embedded chart control that receives the equation and the fitted analysis.
        /// </summary>
        public MultiCurveChartUserControl GetMultiCurveChartUserControl()
        {
            return multiCurveChartInMultiCurveFinder;
        }

        /// <summary>
        /// The three grid getters return the summary, ANOVA and coefficient grids, whose DataSource
        /// is replaced with a new DataTable on each regression and set to null on a clear.
        /// </summary>
        public DataGridView GetRegressionDataGridView()
        {
            return kryptonDataGridViewRegressionTable;
        }

        public DataGridView GetAnovaDataGridView()
        {
            return kryptonaGridViewAnovaTable;
        }

        public DataGridView GetCoefficentsDataGridView()
        {
            return kryptonDataGridViewCoefficientsTable;
        }

        /// <summary>
        /// Any change to the ribbon home-tab options refreshes this control's whole context:
        /// visibility, and optionally the rebuilt combo box and checked list.
        /// </summary>
        private void Workspace_OnRibbonBarHomeTabOptionsChanged(object sender, System.EventArgs e)
        {
            UpdateContext();
        }

        /// <summary>
        /// Finding-group ribbon changes concern only the chart, so they are passed straight through
        /// to it.
        /// </summary>
        private void Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged(object sender, System.EventArgs e)
        {
            multiCurveChartInMultiCurveFinder.RibbonBarHomeTabFindingGroupOptionsChanged();
        }

        /// <summary>
        /// Applies stored dependency-finder options: selects the dependent variable, rechecks
        /// exactly the listed independent variables, then re-selects the last main-grid cell so the
        /// chart can show that row's values.
        /// </summary>
        private void Workspace_OnDependencyFinderOptionsChanged(object sender, EventArgs e)
        {
            // With no independent variables stored there is nothing to restore, and the current
            // selection is left unchanged.
            if (ApplicationSpace.Workspace.DependencyFinderOptions.IndependentVariableList.Count == 0)
            {
                return;
            }

            // Setting SelectedItem raises SelectedIndexChanged, which may write the column name
            // back into the ribbon options.
            comboBoxRegressionDependent.SelectedItem = ApplicationSpace.Workspace.DependencyFinderOptions.DependentVariable;

            // uncheck each checked item
            for (int i = 0; i < checkedListBoxRegressionIndependent.Items.Count; i++)
            {
                // Each SetItemChecked call raises ItemCheck. While
                // m_singleIndenpendentVariableCheck is true, every uncheck here goes through the
                // full row-count test and regression path in that handler.
                checkedListBoxRegressionIndependent.SetItemChecked(i, false);
            }

            // Each stored name is found by a linear scan with exact string comparison. A name with
            // no matching list item is skipped, so a stored variable that is no longer numeric or
            // present is dropped silently.
            foreach (string columnName in ApplicationSpace.Workspace.DependencyFinderOptions.IndependentVariableList)
            {
                int index = 0;
                bool found = false;
                foreach (object item in checkedListBoxRegressionIndependent.Items)
                {
                    if (columnName == item.ToString())
                    {
                        found = true;
                        break;
                    }
                    // The index counts items passed before the match, so it is the position
                    // SetItemChecked needs. For items A, B, C and the name C, the loop ends with
                    // index 2.
                    ++index;                        
                }

                if (found)
                {
                    checkedListBoxRegressionIndependent.SetItemChecked(index, true);
                }
            }

            // check to see if selected rowId is set
            // it won't be, if we are first coming into this control without having clicked on a cell first
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId == Guid.Empty)
            {
                // With no remembered row, the chart's per-row independent-value columns are
                // emptied instead of re-selected.
                multiCurveChartInMultiCurveFinder.ClearIndpendentVariableValueColumns();
                return;
            }

            // reselect the last data grid cell
            DataGridView dataGridView = ApplicationSpace.MainDataGridUserControl.GetDataGridView();
            // The main grid is bound to a DataTable with a primary key, so Rows.Find looks the
            // remembered row up by its Guid. IndexOf then turns it into the position used for the
            // simulated event.
            DataTable dataGridViewDataTable = (DataTable)dataGridView.DataSource;
            DataRow selectedRow = dataGridViewDataTable.Rows.Find(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId);
            int rowIndex = dataGridViewDataTable.Rows.IndexOf(selectedRow);
            int colIndex = dataGridView.Columns[ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName].Index;
            // A left-button, single-click event at that cell is built and passed to the main
            // grid's mouse-down handler, which repeats a user click on the remembered cell.
            MouseEventArgs mouseEvents = new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0);
            DataGridViewCellMouseEventArgs args = new DataGridViewCellMouseEventArgs(colIndex, rowIndex, 0, 0, mouseEvents);
            ApplicationSpace.MainDataGridUserControl.dataGridViewDataTabMainGrid_CellMouseDown(dataGridView, args);
        }

        /// <summary>
        /// Only a closed project resets this control; opening or changing an open project does
        /// nothing here.
        /// </summary>
        private void Workspace_OnProjectChanged(object sender, System.EventArgs e)
        {
            if (!ApplicationSpace.Workspace.Project.IsOpen)
            {
                SetDefaultValues();
            }
        }

        /// <summary>
        /// Reformats all three result grids with the new decimal setting. If a dependent variable
        /// is selected, it also rebuilds the equation text and tells the chart about the decimal
        /// change.
        /// </summary>
        private void ApplicationOptions_OnDataFormatChanged(object sender, System.EventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewRegressionTable, ApplicationSpace.ApplicationOptions.Decimal);
            GlobalDefinitions.ApplyDataFormat(kryptonaGridViewAnovaTable, ApplicationSpace.ApplicationOptions.Decimal);
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewCoefficientsTable, ApplicationSpace.ApplicationOptions.Decimal);

            if (comboBoxRegressionDependent.SelectedItem == null)
            {
                return;
            }

            var dependentColumnName = comboBoxRegressionDependent.SelectedItem.ToString();
            // The string key selects the independent-variable list kept for this finder; the same
            // key is used wherever this control reads the checked columns.
            var checkedIndependentColumnNameList = GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder");
            multiCurveChartInMultiCurveFinder.SetEquationText(ApplicationSpace.Workspace.MultiCurveFitEngine.GetEquationString(dependentColumnName, checkedIndependentColumnNameList));
            multiCurveChartInMultiCurveFinder.DecimalOptionChanged();
        }

        /// <summary>
        /// Runs when a finding is added. It acts only when the workspace's current finding content
        /// came from the multi-curve fit method, then stores the current equation in it and lets
        /// the chart add its part.
        /// </summary>
        private void Workspace_OnAddFinding(object sender, System.EventArgs e)
        {
            var findingContent = ApplicationSpace.Workspace.FindingContent;
            if (findingContent == null)
            {
                return;
            }

            // Findings made by other finder methods fire the same workspace event, so this check
            // keeps this control from writing into them.
            if (findingContent.Method != GlobalDefinitions.FindingMethodDict["MultiCurveFit"])
            {
                return;
            }

            var dependentColumnName = comboBoxRegressionDependent.SelectedItem.ToString();
            var checkedIndependentColumnNameList = GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder");
            ApplicationSpace.Workspace.MultiCurveFitEngine.UpdateEquation(findingContent, dependentColumnName, checkedIndependentColumnNameList);
            multiCurveChartInMultiCurveFinder.AddFinding();
        }

        /// <summary>
        /// Restores a saved multi-curve finding into the selectors: its dependent name sets the
        /// combo box, its selected item names become the only checked items, then the chart loads
        /// its grids.
        /// </summary>
        private void Workspace_OnPushFindingToControls(object sender, EventArgs e)
        {
            var findingContent = ApplicationSpace.Workspace.FindingContent;
            if (findingContent == null)
            {
                return;
            }

            if (findingContent.Method != GlobalDefinitions.FindingMethodDict["MultiCurveFit"])
            {
                return;
            }

            // For this finding method the dependent variable is stored in Correlation.XAxisName.
            // An empty name or an empty selection list means there is nothing to restore, and the
            // current state is kept.
            var dependentVariable = findingContent.Correlation.XAxisName;
            if (dependentVariable == "")
            {
                return;
            }

            if (findingContent.Correlation.SelectedItemNames.Count == 0) 
            {
                return;
            }
            
            comboBoxRegressionDependent.SelectedItem = dependentVariable;

            // uncheck each checked item
            for (int i = 0; i < checkedListBoxRegressionIndependent.Items.Count; i++)
            {
                checkedListBoxRegressionIndependent.SetItemChecked(i, false);
            }

            foreach (string columnName in findingContent.Correlation.SelectedItemNames)
            {
                int index = 0;
                bool found = false;
                foreach (object item in checkedListBoxRegressionIndependent.Items)
                {
                    // Carriage returns are removed from both sides, so a saved name and a list
                    // item that differ only by embedded line breaks still match.
                    if (GlobalDefinitions.RemoveCarriageReturn(columnName) == GlobalDefinitions.RemoveCarriageReturn(item.ToString()))
                    {
                        found = true;
                        break;
                    }
                    ++index;
                }

                if (found)
                {
                    checkedListBoxRegressionIndependent.SetItemChecked(index, true);
                }
            }

            multiCurveChartInMultiCurveFinder.PushFindingToDataGridControls();
        }

        /// <summary>
        /// After a finding equation is added, every independent variable is unchecked, which
        /// through ItemCheck clears the result tables, and the chart then handles its own post-add
        /// step.
        /// </summary>
        private void Workspace_OnPostAddFindingEquation(object sender, MyEventArgs e)
        {
            // uncheck each checked item
            for (int i = 0; i < checkedListBoxRegressionIndependent.Items.Count; i++)
            {
                checkedListBoxRegressionIndependent.SetItemChecked(i, false);
            }

            multiCurveChartInMultiCurveFinder.OnPostAddFindingEquation();
        }


        /// <summary>
        /// Message-box clicks are forwarded to the chart unfiltered; the chart decides from the
        /// message box's state whether the click concerns it.
        /// </summary>
        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, System.EventArgs e)
        {
            multiCurveChartInMultiCurveFinder.MessageBoxButtonClicked(sender, e);                        
        }

        /// <summary>
        /// Handles the save-finding form only when it closed with OK and was opened for this
        /// finder. Create saves at once; Replace first asks for a yes/no confirmation.
        /// </summary>
        private void SaveFindingForm_OnSaveFindingFormButtonClicked(object sender, System.EventArgs e)
        {
            if (ApplicationSpace.SaveFindingForm.DialogResult != DialogResult.OK)
            {
                return;
            }

            if (ApplicationSpace.SaveFindingForm.CurrentControl != GlobalDefinitions.ApplicationControls.MultiCurveFinder)
            {
                return;
            }

            if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Create)
            {
                ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.SaveFindingForm.Finding, ApplicationSpace.SaveFindingForm.FindingContent);
                return;
            }
            
            if (ApplicationSpace.SaveFindingForm.FindingActionEnum == GlobalDefinitions.FindingActionEnum.Replace)
            {
                // The action enum is set before Show so the later button click, forwarded to the
                // chart by the message-box handler above, can be identified as a replace of a
                // multi-curve finding.
                ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.ReplaceMultiCurveFinding;                
                ApplicationSpace.EvroRixMessageBox.Show("Are you sure to replace the current finding?", "Replace Finding", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            }
        }

        #endregion Events

        #region Methods

        /// <summary>
        /// Refreshes the control from the workspace. Visibility comes first, then an optional full
        /// rebuild, then the checked list, which may trigger the regression.
        /// </summary>
        private void UpdateContext()
        {
            ShowHideControls();
            if (ApplicationSpace.RebuildDVComboBox)
            {
                // The order matters: clearing drops the old source table and items, the source
                // table is then rebuilt from the current grid data, and only then is the combo box
                // refilled with the same column list.
                ResetControls();
                UpdateMemberVariables();
                FillComboBoxRegressionControl();
            }

            UpdateCheckedListBoxRegressionControl();

            // Assigns the chart's independent-variable table back to itself, so whatever the
            // property's setter does runs again with the current table.
            multiCurveChartInMultiCurveFinder.IndependentVariableDataTable = multiCurveChartInMultiCurveFinder.IndependentVariableDataTable;
        }

        /// <summary>
        /// Public entry for a full reset; callers outside this control use it to return the finder
        /// to its empty state.
        /// </summary>
        public void SetDefaultValues()
        {
            ResetControls();
        }

        /// <summary>
        /// clear the member variables, listbox and combobox
        /// </summary>
        private void ResetControls()
        {         
            // The source table is set to null here, not emptied, so the ItemCheck handler must not
            // reach its row-count test before UpdateMemberVariables has run again; otherwise the
            // exception path in that handler takes over.
            m_regressionSourceDataTable = null;
            // Restores the default in which every single check runs the regression at once.
            m_singleIndenpendentVariableCheck = true;
            mySplitContainerMultiCurveChartAndStatistics.BackColor = GlobalDefinitions.ControlDefaultBackColor;
            comboBoxRegressionDependent.Items.Clear();
            checkedListBoxRegressionIndependent.Items.Clear();
            ClearRegressionStatisticsControls();

            multiCurveChartInMultiCurveFinder.SetDefaultValues();
        }

        /// <summary>
        /// selected column name and valid rows data table
        /// </summary>
        private void UpdateMemberVariables()
        {
            // With no grid data loaded, the previous source table stays as it is, which after a
            // reset is null.
            if (ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                return;
            }
            // ToTable(false, columns) copies the default view's rows, keeping duplicates, but only
            // the project's complete, non-constant numeric columns. The regression therefore never
            // sees text columns or hidden rows.
            m_regressionSourceDataTable = ApplicationSpace.Workspace.DataGridDataTable.DefaultView.ToTable(false, ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList.ToArray());
        }

        /// <summary>
        /// Collapses or restores the left regression panel. FixedPanel.None means it is expanded,
        /// so the first click collapses it and the next click restores it.
        /// </summary>
        private void OnGroupRegressionLeftRight(object sender, EventArgs e)
        {
            mySplitContainerMultiCurveFinder.SuspendLayout();
            if (mySplitContainerMultiCurveFinder.FixedPanel == FixedPanel.None)
            {
                mySplitContainerMultiCurveFinder.FixedPanel = FixedPanel.Panel1;
                mySplitContainerMultiCurveFinder.IsSplitterFixed = true;

                // The current splitter position is saved before collapsing so the restore branch
                // can put it back.
                _widthLRCorrelation = mySplitContainerMultiCurveFinder.SplitterDistance;
                Int32 widthHeader = kryptonHeaderGroupRegression.Width;
                // The header's preferred height is used as the collapsed width, because once the
                // header is rotated to the right edge its height becomes the strip's width.
                // Panel1MinSize is lowered first so the splitter may move that far left.
                Int32 widthButton = kryptonHeaderGroupRegression.PreferredSize.Height;
                mySplitContainerMultiCurveFinder.Panel1MinSize = widthButton;
                Int32 newSplitPos = widthButton;
                mySplitContainerMultiCurveFinder.SplitterDistance = newSplitPos;
                kryptonHeaderGroupRegression.HeaderPositionPrimary = VisualOrientation.Right;
                kryptonHeaderGroupRegression.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Near;
            }
            else
            {
                mySplitContainerMultiCurveFinder.FixedPanel = FixedPanel.None;
                mySplitContainerMultiCurveFinder.IsSplitterFixed = false;
                // Panel1MinSize goes back to 100 before the saved distance is restored. A saved
                // width below 100 would be raised by the split container's own limits.
                mySplitContainerMultiCurveFinder.Panel1MinSize = 100;
                mySplitContainerMultiCurveFinder.SplitterDistance = _widthLRCorrelation;
                kryptonHeaderGroupRegression.HeaderPositionPrimary = VisualOrientation.Top;
                kryptonHeaderGroupRegression.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Far;
            }
            mySplitContainerMultiCurveFinder.ResumeLayout();
        }

        /// <summary>
        /// Collapses or restores the right statistics panel, the mirror of the left-panel toggle,
        /// but here the fixed panel is Panel2 and the splitter moves right.
        /// </summary>
        private void OnGroupMultiCurveStatisticsLeftRight(object sender, EventArgs e)
        {
            mySplitContainerMultiCurveChartAndStatistics.SuspendLayout();
            if (mySplitContainerMultiCurveChartAndStatistics.FixedPanel == FixedPanel.None)
            {
                mySplitContainerMultiCurveChartAndStatistics.FixedPanel = FixedPanel.Panel2;
                mySplitContainerMultiCurveChartAndStatistics.IsSplitterFixed = true;

                _widthMultiCurveChart = mySplitContainerMultiCurveChartAndStatistics.SplitterDistance;
                Int32 widthHeader = kryptonHeaderGroupMultiCurveStatistics.Width;
                Int32 widthButton = kryptonHeaderGroupMultiCurveStatistics.PreferredSize.Height;
                mySplitContainerMultiCurveChartAndStatistics.Panel2MinSize = widthButton;
                // The splitter moves right by the header width minus the collapsed width, so only
                // a strip stays. For example, distance 312, header 255 and strip 30 give 312 + 255
                // - 30 = 537.
                Int32 newSplitPos = mySplitContainerMultiCurveChartAndStatistics.SplitterDistance + widthHeader - widthButton;
                mySplitContainerMultiCurveChartAndStatistics.SplitterDistance = newSplitPos;
                kryptonHeaderGroupMultiCurveStatistics.HeaderPositionPrimary = VisualOrientation.Right;
                kryptonHeaderGroupMultiCurveStatistics.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Near;
            }
            else
            {
                mySplitContainerMultiCurveChartAndStatistics.FixedPanel = FixedPanel.None;
                mySplitContainerMultiCurveChartAndStatistics.IsSplitterFixed = false;
                mySplitContainerMultiCurveChartAndStatistics.Panel2MinSize = 100;
                mySplitContainerMultiCurveChartAndStatistics.SplitterDistance = _widthMultiCurveChart;
                kryptonHeaderGroupMultiCurveStatistics.HeaderPositionPrimary = VisualOrientation.Top;
                kryptonHeaderGroupMultiCurveStatistics.ButtonSpecs[0].Edge = PaletteRelativeEdgeAlign.Far;
            }
            mySplitContainerMultiCurveChartAndStatistics.ResumeLayout();
        }

        /// <summary>
        /// SelectionChangeCommitted fires only for a user choice, not for a programmatic
        /// SelectedItem. A user pick therefore forgets the remembered grid row, and later option
        /// handling will not re-select an old cell.
        /// </summary>
        private void comboBoxRegressionDependent_SelectionChangeCommitted(object sender, EventArgs e)
        {
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId = Guid.Empty;
        }

        /// <summary>
        /// Mirrors the chosen dependent column into the ribbon options only when it differs, so a
        /// programmatic selection of the same column does not start another round of updates.
        /// </summary>
        private void comboBoxRegressionDependent_SelectedIndexChanged(object sender, EventArgs e)
        {
            var selectedColumnName = comboBoxRegressionDependent.SelectedItem.ToString();
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName != selectedColumnName)
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = selectedColumnName;
                // Reassigns the options object to its own property so that it passes through the
                // property setter again, the path by which the change is published.
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
            }
        }

        /// <summary>
        /// The only route into the regression. It records the item's new checked state in the
        /// workspace dictionary, then, unless a batch is in progress, validates the row count and
        /// rebuilds the statistics.
        /// </summary>
        public void checkedListBoxRegressionIndependent_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            string name = checkedListBoxRegressionIndependent.Items[e.Index].ToString();
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                if (e.NewValue == CheckState.Checked)
                {
                    // ItemCheck fires before the list box commits the new state, so the dictionary
                    // is updated first and read back below through
                    // GetIndependentVariableToCheckList.
                    ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[name].CheckedInMultiCurveFinder = true;
                }
                else if (e.NewValue == CheckState.Unchecked)
                {
                    ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[name].CheckedInMultiCurveFinder = false;
                }

                // During a batch in UpdateCheckedListBoxRegressionControl only the checked state
                // is recorded; the regression waits for the batch's final item.
                if (!m_singleIndenpendentVariableCheck)
                {
                    return;
                }
                var checkedIndependentColumnNameList = GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder");
                // The fit needs at least two more rows than checked variables. With 5 rows and 4
                // variables, 5 - 4 = 1 < 2 and the check is refused; with 6 rows and 4 variables,
                // 6 - 4 = 2 and it goes ahead.
                if ((m_regressionSourceDataTable.Rows.Count - checkedIndependentColumnNameList.Count) < 2)
                {
                    // The warning is shown only for broadcast-triggered updates outside of project
                    // opening, so restoring a project does not raise dialogs for its stored
                    // selections.
                    if (ApplicationSpace.Workspace.Project.MessageEnum == GlobalDefinitions.MessageEnum.BroadCastMessage && ApplicationSpace.Workspace.Project.ProjectActionEnum != GlobalDefinitions.ProjectActionEnum.Open)
                    {
                        string message = "The number of rows needs to be 2 greater than the number of independent variables being used for analysis.";
                        ApplicationSpace.EvroRixMessageBox.Show(message);
                    }
                    ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA = null;
                    multiCurveChartInMultiCurveFinder.ClearControls();
                    ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[name].CheckedInMultiCurveFinder = false;
                    // Setting NewValue inside ItemCheck cancels the check, so the list box, the
                    // dictionary entry and the cleared engine result all agree that the item is
                    // unchecked.
                    e.NewValue = CheckState.Unchecked;
                    ShowHideControls();
                    return;
                }
                UpdateRegressionStatisticsControls();
            }
            catch (Exception ex)
            {
                // Any failure in the calculation or table building is shown to the user and
                // handled the same way as a refused check: result dropped, chart cleared, item
                // reverted.
                ApplicationSpace.EvroRixMessageBox.Show(ex.Message);
                ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA = null;
                multiCurveChartInMultiCurveFinder.ClearControls();
                ApplicationSpace.Workspace.ColumnCheckedStateInFindersDict[name].CheckedInMultiCurveFinder = false;
                e.NewValue = CheckState.Unchecked;
                ShowHideControls();
            }
        }

        /// <summary>
        /// Checks or unchecks every item. Each call raises ItemCheck, so with the gate open every
        /// item runs the full handler.
        /// </summary>
        private void ToggleListItems(bool flag)
        {
            int count = checkedListBoxRegressionIndependent.Items.Count;
            for (int i = 0; i < count; ++i)
            {
                checkedListBoxRegressionIndependent.SetItemChecked(i, flag);
            }
        }

        /// <summary>
        /// update all the statistics from multiple regression analysis
        /// </summary>
        private void UpdateRegressionStatisticsControls()
        {
            // Old tables are cleared first, so if no dependent variable or no checked variables
            // are present, the grids stay empty and hidden.
            ClearRegressionStatisticsControls();

            var dependentColumnName = comboBoxRegressionDependent.SelectedItem;
            var checkedIndependentColumnNameList = GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder");

            if (dependentColumnName == null)
            {
                return;
            }

            if (checkedIndependentColumnNameList.Count == 0)
            {
                return;
            }

            // Recalculates and fills the grids; the chart is then drawn from the same dependent
            // name, checked list and resulting analysis.
            AccordRegression(m_regressionSourceDataTable, dependentColumnName.ToString(), checkedIndependentColumnNameList);

            var multiCurveChart = multiCurveChartInMultiCurveFinder;            
            // The checked list is read a second time only to build the equation string; the chart
            // receives the first list.
            var newColumnNameList = GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder");
            var equationString = ApplicationSpace.Workspace.MultiCurveFitEngine.GetEquationString(dependentColumnName.ToString(), newColumnNameList);
            multiCurveChart.MakeChart(equationString, dependentColumnName.ToString(), checkedIndependentColumnNameList, ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA);            
        }

        /// <summary>
        /// Converts the ANOVA source collection into a six-column table. A null collection gives
        /// the columns with no rows.
        /// </summary>
        private DataTable GetAnovaTable(AnovaSourceCollection table)
        {
            // Create a new Data Table
            DataTable anovaTable = new DataTable();
            anovaTable.Columns.Add("Source", typeof(string));
            anovaTable.Columns.Add("Sum of Squares", typeof(double));
            anovaTable.Columns.Add("Degrees of Freedom", typeof(int));
            anovaTable.Columns.Add("Mean Squares", typeof(double));
            anovaTable.Columns.Add("P-Value", typeof(double));
            anovaTable.Columns.Add("F-Statistic", typeof(double));

            if (table != null)
            {
                foreach (AnovaVariationSource source in table)
                {
                    // Sources without a significance test, such as the total row, get a null
                    // P-Value, which the DataTable stores as DBNull and the grid shows as an empty
                    // cell.
                    if (source.Significance == null)
                    {
                        anovaTable.Rows.Add(source.Source, source.SumOfSquares, source.DegreesOfFreedom, source.MeanSquares, null, source.Statistic);
                    }
                    else
                    {
                        anovaTable.Rows.Add(source.Source, source.SumOfSquares, source.DegreesOfFreedom, source.MeanSquares, source.Significance.PValue, source.Statistic);
                    }
                }
            }

            return anovaTable;
        }

        /// <summary>
        /// Builds one row per coefficient. The coefficients are matched by position to the checked
        /// column names, which replace the analysis's own labels where the list reaches.
        /// </summary>
        private DataTable GetCoeffientDataTable(LinearRegressionCoefficientCollection coefficients, string[] independentColumnNameArray)
        {
            // Create a new Data Table
            DataTable coefficientTable = new DataTable();
            coefficientTable.Columns.Add("Name", typeof(string));
            coefficientTable.Columns.Add("Coefficient Value", typeof(double));
            coefficientTable.Columns.Add("Std. Error", typeof(double));
            coefficientTable.Columns.Add("t Test", typeof(double));
            coefficientTable.Columns.Add("P-Value", typeof(double));
            coefficientTable.Columns.Add("Upper Confidence Limit", typeof(double));
            coefficientTable.Columns.Add("Lower Confidence Limit", typeof(double));

            int index = 0;
            foreach (LinearRegressionCoefficient coefficient in coefficients)
            {
                string name = "";
                // Coefficients past the end of the name list keep the analysis's own Name. With
                // two checked columns, a third coefficient at index 2 is labelled by its Name
                // property.
                if (index < independentColumnNameArray.Count())
                {
                    name = independentColumnNameArray[index];
                }
                else
                {
                    name = coefficient.Name;
                }
                // The P-Value column is taken from the F test while the t Test column shows the t
                // statistic.
                coefficientTable.Rows.Add(name, coefficient.Value, coefficient.StandardError, coefficient.TTest.Statistic, coefficient.FTest.PValue, coefficient.ConfidenceUpper, coefficient.ConfidenceLower);
                ++index;
            }

            return coefficientTable;
        }

        private void AccordRegression(DataTable table, string dependentColumnName, List<string> checkedIndependentColumnNameList)
        {
            // Calculate stores its result in the engine's MLRA property, which is read right
            // after, so the analysis and the engine's later equation string come from the same
            // fit.
            ApplicationSpace.Workspace.MultiCurveFitEngine.Calculate(table, dependentColumnName, checkedIndependentColumnNameList, true);
            var mlra = ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA;

            DataTable regressionTable = new DataTable();
            regressionTable.Columns.Add("Statistics", typeof(string));
            regressionTable.Columns.Add("Value", typeof(double));

            // Multiple R is the square root of R squared; for example an R squared of 0.81 gives
            // 0.9.
            regressionTable.Rows.Add("Multiple R", Math.Pow(mlra.RSquared, .5));
            regressionTable.Rows.Add("R Square", mlra.RSquared);
            regressionTable.Rows.Add("Adjusted R Square", mlra.RSquareAdjusted);
            regressionTable.Rows.Add("Standard Error", mlra.StandardError);
            regressionTable.Rows.Add("Observations", mlra.NumberOfSamples);
            // Assigning DataSource raises DataSourceChanged, whose handler applies the decimal
            // format; ClearSelection then removes the default highlighted first cell.
            kryptonDataGridViewRegressionTable.DataSource = regressionTable;
            kryptonDataGridViewRegressionTable.ClearSelection();

            kryptonaGridViewAnovaTable.DataSource = GetAnovaTable(mlra.Table);
            kryptonaGridViewAnovaTable.ClearSelection();

            kryptonDataGridViewCoefficientsTable.DataSource = GetCoeffientDataTable(mlra.Coefficients, checkedIndependentColumnNameList.ToArray());
            kryptonDataGridViewCoefficientsTable.ClearSelection();

            // Called after all three grids are bound, because ShowHideControls makes them visible
            // only once MLRA is set.
            ShowHideControls();
        }

        #endregion Methods

        #region CB Methods

        /// <summary>
        /// Adds each complete, non-constant numeric column as a choice. It is only called after the
        /// items were cleared, so names are not duplicated.
        /// </summary>
        private void FillComboBoxRegressionControl()
        {
            foreach (string name in ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList)
            {
                comboBoxRegressionDependent.Items.Add(name);
            }
        }

        #endregion CB Methods

        #region CL Methods

        /// <summary>
        /// Rebuilds the independent-variable list from the project's list and rechecks the columns
        /// already marked for this finder. With no selected column name in the ribbon options it
        /// does nothing.
        /// </summary>
        private void UpdateCheckedListBoxRegressionControl()
        {
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == "")
            {
                return;
            }

            checkedListBoxRegressionIndependent.Items.Clear();
            // Selecting the dependent column here raises SelectedIndexChanged, which returns
            // without further updates because the name already matches the options.
            comboBoxRegressionDependent.SelectedItem = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;

            var checkedIndependentColumnNameList = GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder");
            
            var indices = new List<int>();
            foreach (string columnName in ApplicationSpace.Workspace.Project.IndependentVariableToCheckList)
            {
                int index = checkedListBoxRegressionIndependent.Items.Add(columnName);
                // Only the positions of items to check are collected here; checking is done
                // afterwards so the batch gate can be applied.
                if (checkedIndependentColumnNameList.Contains(columnName))
                {
                    indices.Add(index);
                }
            }
            
            //To execute multiple-linear process as a batch, only to check last checkBox at last time.
            m_singleIndenpendentVariableCheck = false;
            for (int i = 0; i < indices.Count; ++i)
            {                       
                // The gate opens on the final index, or on every index while a finding is pushed.
                // With indices {1, 3, 4}, the first two checks only record state and the third
                // runs the regression once with all three variables.
                if ((i == (indices.Count - 1)) || (ApplicationSpace.Workspace.Project.MessageEnum == GlobalDefinitions.MessageEnum.PushFinding))
                {
                    m_singleIndenpendentVariableCheck = true;
                }                
                checkedListBoxRegressionIndependent.SetItemChecked(indices[i], true);
            }
            // Reopened after the loop so later single user checks run the regression again, even
            // when the list had nothing to check.
            m_singleIndenpendentVariableCheck = true;
            
        }

        /// <summary>
        /// clear the regression, coefficients and ANOVA tables
        /// </summary>
        private void ClearRegressionStatisticsControls()
        {
            // Setting each DataSource to null raises DataSourceChanged as well, so the format
            // handler runs on empty grids.
            kryptonDataGridViewRegressionTable.DataSource = null;
            kryptonDataGridViewCoefficientsTable.DataSource = null;
            kryptonaGridViewAnovaTable.DataSource = null;

            ShowHideControls();
        }

        /// <summary>
        /// Sets visibility in two independent parts: result tables and chart follow whether a
        /// complete regression exists, and the selectors follow the grid view option and the
        /// license.
        /// </summary>
        private void ShowHideControls()
        {
            // hide the statistics control if there are no independent variable checked, or if no dependent variable state
            if (comboBoxRegressionDependent.SelectedIndex == -1 || GlobalDefinitions.GetIndependentVariableToCheckList("MultiCurve Finder").Count == 0 || ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA == null)
            {
                kryptonLabelRegressionTable.Visible = false;
                kryptonDataGridViewRegressionTable.Visible = false;
                kryptonLabelAnovaTable.Visible = false;
                kryptonaGridViewAnovaTable.Visible = false;
                kryptonLabelCoefficientsTable.Visible = false;
                kryptonDataGridViewCoefficientsTable.Visible = false;
                multiCurveChartInMultiCurveFinder.Visible = false;
                // Panel2 autoscroll is turned off while the results are hidden, so no scroll bars
                // remain around the empty area.
                mySplitContainerMultiCurveFinder.Panel2.AutoScroll = false;
            }
            else
            {
                kryptonLabelRegressionTable.Visible = true;
                kryptonDataGridViewRegressionTable.Visible = true;
                kryptonLabelAnovaTable.Visible = true;
                kryptonaGridViewAnovaTable.Visible = true;
                kryptonLabelCoefficientsTable.Visible = true;
                kryptonDataGridViewCoefficientsTable.Visible = true;
                multiCurveChartInMultiCurveFinder.Visible = true;
                mySplitContainerMultiCurveFinder.Panel2.AutoScroll = true;
            }

            // show/hide the dependent variable combobox and independent variable checkbox list
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.All
                || ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.NonText)
            {
                // Even with a suitable grid view option, an unlicensed application keeps the
                // dependent combo box disabled and the independent list hidden.
                if (ApplicationSpace.IsLicensed)
                {
                    comboBoxRegressionDependent.Enabled = true;
                    checkedListBoxRegressionIndependent.Enabled = true;
                    checkedListBoxRegressionIndependent.Visible = true;
                }
                else
                {
                    comboBoxRegressionDependent.Enabled = false;
                    checkedListBoxRegressionIndependent.Enabled = false;
                    checkedListBoxRegressionIndependent.Visible = (false);                    
                }
            }
            else
            {
                // Any grid view option other than All or NonText disables the selectors whatever
                // the license state.
                comboBoxRegressionDependent.Enabled = false;
                checkedListBoxRegressionIndependent.Enabled = false;
                checkedListBoxRegressionIndependent.Visible = (false);
            }
        }

        #endregion CL Methods

        #region Regression Statistics Methods

        /// <summary>
        /// Regression table right button menu: Copy, Copy with header
        /// </summary>
        public void kryptonDataGridViewRegressionTable_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {               
            // A right click fills the shared application menu strip with Copy and Copy With Header
            // for this grid; any other button marks this grid as the last highlighted one and
            // applies its grid styles.
            if (e.Button == MouseButtons.Right)
            {                
                // The menu strip is shared by every grid, so its items are cleared first;
                // otherwise entries from an earlier grid would remain and copy the wrong table.
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();

                ToolStripMenuItem menuItemCopy = new ToolStripMenuItem("Copy");
                menuItemCopy.Click += new EventHandler(mnuRegressionTableCopy_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { menuItemCopy});

                ToolStripMenuItem menuItemCopyWithHeader = new ToolStripMenuItem("Copy With Header");
                menuItemCopyWithHeader.Click += new EventHandler(mnuRegressionTableCopyWithHeader_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { menuItemCopyWithHeader });

                // The menu is built for every owner but shown only when the owner is EvroRix.
                if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                {
                    // The cursor's screen position is converted to grid coordinates because Show
                    // places the menu relative to the given control.
                    Point locationOnForm = kryptonDataGridViewRegressionTable.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(kryptonDataGridViewRegressionTable, locationOnForm);
                }

            }
            else
            {
                GlobalDefinitions.SetLastHighlightedDGV("MultiCurve Finder", kryptonDataGridViewRegressionTable);
                GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(this, kryptonDataGridViewRegressionTable);
            }
        }

        /// <summary>
        /// Copies the selected cells without column headers.
        /// </summary>
        private void mnuRegressionTableCopy_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewRegressionTable, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }

        /// <summary>
        /// Copies the selected cells with their column header text, useful for pasting labelled
        /// statistics.
        /// </summary>
        private void mnuRegressionTableCopyWithHeader_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewRegressionTable, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }

        /// <summary>
        /// ANOVA table right button menu: Copy, Copy with header
        /// </summary>
        public void kryptonaGridViewAnovaTable_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {
            // Same menu logic as the regression grid, with the copy handlers pointing at the ANOVA
            // grid.
            if (e.Button == MouseButtons.Right)
            {
                // Create a new ToolStripMenuItem 
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();
                
                ToolStripMenuItem menuItemCopy = new ToolStripMenuItem("Copy");
                menuItemCopy.Click += new EventHandler(mnuAnovaTableCopy_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { menuItemCopy });

                ToolStripMenuItem menuItemCopyWithHeader = new ToolStripMenuItem("Copy With Header");
                menuItemCopyWithHeader.Click += new EventHandler(mnuAnovaTableCopyWithHeader_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { menuItemCopyWithHeader });

                if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                {
                    Point locationOnForm = kryptonaGridViewAnovaTable.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(kryptonaGridViewAnovaTable, locationOnForm);
                }

            }
            else
            {
                // Records the ANOVA grid as the last highlighted grid for this finder, the same
                // key used for the other two grids.
                GlobalDefinitions.SetLastHighlightedDGV("MultiCurve Finder", kryptonaGridViewAnovaTable);
                GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(this, kryptonaGridViewAnovaTable);
            }
        }

        private void mnuAnovaTableCopy_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonaGridViewAnovaTable, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }

        private void mnuAnovaTableCopyWithHeader_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonaGridViewAnovaTable, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }

        /// <summary>
        /// Coefficient table right button menu: Copy, Copy with header
        /// </summary>
        public void kryptonDataGridViewCoefficientsTable_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {
            // Same menu logic again, bound to the coefficients grid.
            if (e.Button == MouseButtons.Right)
            {
                // Create a new ToolStripMenuItem 
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();
                
                ToolStripMenuItem menuItemCopy = new ToolStripMenuItem("Copy");
                menuItemCopy.Click += new EventHandler(mnuCoefficientsTableCopy_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { menuItemCopy });

                ToolStripMenuItem menuItemCopyWithHeader = new ToolStripMenuItem("Copy With Header");
                menuItemCopyWithHeader.Click += new EventHandler(mnuCoefficientsTableCopyWithHeader_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { menuItemCopyWithHeader });

                if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                {
                    Point locationOnForm = kryptonDataGridViewCoefficientsTable.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(kryptonDataGridViewCoefficientsTable, locationOnForm);
                }

            }
            else
            {
                GlobalDefinitions.SetLastHighlightedDGV("MultiCurve Finder", kryptonDataGridViewCoefficientsTable);
                GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(this, kryptonDataGridViewCoefficientsTable);
            }
        }

        private void mnuCoefficientsTableCopy_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewCoefficientsTable, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }

        private void mnuCoefficientsTableCopyWithHeader_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(kryptonDataGridViewCoefficientsTable, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }

        #endregion Regression Statistics Methods

        #region Key Press for Copy

        private void kryptonDataGridViewRegressionTable_KeyDown(object sender, KeyEventArgs e)
        {
            // Each grid passes itself as sender, and the shared helper handles the copy shortcut
            // for that grid.
            GlobalDefinitions.CtrlCPressed((KryptonDataGridView)sender);
        }

        private void kryptonaGridViewAnovaTable_KeyDown(object sender, KeyEventArgs e)
        {
            GlobalDefinitions.CtrlCPressed((KryptonDataGridView)sender);
        }

        private void kryptonDataGridViewCoefficientsTable_KeyDown(object sender, KeyEventArgs e)
        {
            GlobalDefinitions.CtrlCPressed((KryptonDataGridView)sender);
        }

        #endregion

        #region Decimal option handling

        /// <summary>
        /// Every rebinding reapplies the current decimal setting, so new result tables never appear
        /// with default number formatting.
        /// </summary>
        private void kryptonDataGridViewRegressionTable_DataSourceChanged(object sender, EventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewRegressionTable, ApplicationSpace.ApplicationOptions.Decimal);
        }

        private void kryptonaGridViewAnovaTable_DataSourceChanged(object sender, EventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonaGridViewAnovaTable, ApplicationSpace.ApplicationOptions.Decimal);
        }

        private void kryptonDataGridViewCoefficientsTable_DataSourceChanged(object sender, EventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewCoefficientsTable, ApplicationSpace.ApplicationOptions.Decimal);
        }

        /// <summary>
        /// A header click can sort the grid, and the number format is applied again afterwards.
        /// </summary>
        private void kryptonDataGridViewRegressionTable_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewRegressionTable, ApplicationSpace.ApplicationOptions.Decimal);
        }

        private void kryptonaGridViewAnovaTable_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonaGridViewAnovaTable, ApplicationSpace.ApplicationOptions.Decimal);
        }

        private void kryptonDataGridViewCoefficientsTable_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            GlobalDefinitions.ApplyDataFormat(kryptonDataGridViewCoefficientsTable, ApplicationSpace.ApplicationOptions.Decimal);
        }
        #endregion

        #region Member Variables

        /// <summary>
        /// Holds the numeric-only copy of the grid data used by every regression; ResetControls
        /// sets it to null and UpdateMemberVariables rebuilds it.
        /// </summary>
        DataTable m_regressionSourceDataTable = new DataTable();
        /// <summary>
        /// The two widths are the splitter distances saved at collapse time and restored when each
        /// panel is expanded again.
        /// </summary>
        private Int32 _widthLRCorrelation;
        private Int32 _widthMultiCurveChart;
        /// <summary>
        /// True means each check runs the regression at once; UpdateCheckedListBoxRegressionControl
        /// holds it false during a batch until the final check.
        /// </summary>
        private bool m_singleIndenpendentVariableCheck = true;

        #endregion Member Variables
    }
}
