/*
 * Hosts the main data grid of the Data page. It binds ApplicationSpace.Workspace.DataGridDataTable
 * to a Krypton grid, keeps sort, selection, column visibility and calibration colours in step with
 * the workspace, and turns clicks into context menus and findings. Workspace, form and message-box
 * events arrive through handlers subscribed in the constructor, while grid mouse and key events
 * come through handlers wired in InitializeComponent. The selected row and column indices and the
 * one-entry sort map are shared state: a click sets them and the menu handlers read them later.
 * Sorting replaces the workspace table and keeps an unsorted copy for RemoveSort.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using SpreadsheetGear;
using ComponentFactory.Krypton.Toolkit;
using static EvroRix.GlobalDefinitions;
using Color = System.Drawing.Color;

namespace EvroRix
{
    /// <summary>
    /// The constructor subscribes to ApplicationSpace.Workspace and the shared dialogs, so those
    /// must exist before construction. m_tip is created only by SetDefaultValues or a hover, so
    /// SetDefaultValues must run before GetToolTip is called.
    /// </summary>
    public class MainDataGridUserControl : EvroRixBaseControl
    {
        /// <summary>
        /// Maps a grid column index to its current sort direction. Every writer clears it before
        /// adding, so it holds at most one entry: the column last sorted through SortDataGrid or
        /// restored by PushFindingToDataGridControls.
        /// </summary>
        private Dictionary<int, SortOrder> m_sortColumns = new Dictionary<int, SortOrder>();
        /// <summary>
        /// Horizontal scroll offset recorded by the Scroll handler. It is written back after header
        /// clicks and in RemoveSort so the view keeps its horizontal position.
        /// </summary>
        private int m_horizontalScrollPosition = 0;
        /// <summary>
        /// Index of the column last clicked or right-clicked, or -1. Several handlers use it as an
        /// index into DataGridDataTable.Columns, so grid column indices must follow table column
        /// order. Dragging columns (AllowUserToOrderColumns) changes only DisplayIndex, not Index,
        /// so the match still holds.
        /// </summary>
        private int m_selectedCellColumnIndex = -1;
        /// <summary>
        /// Row of the last left-clicked cell, or -1. A column header right-click resets it to -1,
        /// so cell-based menu actions such as creating a finding return early.
        /// </summary>
        private int m_selectedCellRowIndex = -1;
        /// <summary>
        /// Becomes the enabled state of the Calibrate Findings ribbon button in UpdateContext:
        /// false with no grid table, otherwise true only when EvroRixDBDataTable is loaded.
        /// </summary>
        private bool m_enableCalibration = true;
        /// <summary>
        /// Lazily filled caches of numeric column names for calibration. The getters refill them
        /// only while they are empty, and a data source change or SetDefaultValues clears them.
        /// </summary>
        private List<string> m_inputsForCalibration;
        private List<string> m_metricsForCalibration;
        /// <summary>
        /// Whether Shift is held. It is updated on every KeyDown and KeyUp and passed to
        /// SelectDataGridViewCell on left clicks.
        /// </summary>
        private bool m_shift = false;
        /// <summary>
        /// Holds the replacement content built by mnuReplaceDataFinding_Click until the user
        /// confirms in the message box. EvroRixMessageBox_OnMessageBoxButtonClicked then reads it,
        /// so it must be set before that confirmation arrives.
        /// </summary>
        private FindingContent m_newFindingContent = null;
        /// <summary>
        /// The single grid of this control. InitializeComponent makes it read-only and docked to
        /// fill, disallows user-added rows, and wires all its mouse, key, scroll and sort events.
        /// </summary>
        private ComponentFactory.Krypton.Toolkit.KryptonDataGridView dataGridViewDataTabMainGrid;
        /// <summary>
        /// Replaced on each header or calibrated-cell hover and disposed on cell leave, so it can
        /// be null between those events.
        /// </summary>
        private ToolTip m_tip;
        /// <summary>
        /// Shown over the grid by ShowHideControls when no data is loaded.
        /// </summary>
        private KryptonLabel kryptonLabelNoDataAvailable;
        private IContainer components;


        public MainDataGridUserControl()
        {
            InitializeComponent();

            ApplicationSpace.Workspace.OnAddFinding += new Workspace.AddFindingEventHandler(Workspace_OnAddFinding);
            ApplicationSpace.Workspace.OnDataGridViewDataSourceChanged += Workspace_OnDataGridViewDataSourceChanged;
            ApplicationSpace.Workspace.OnPushFindingToControls += Workspace_OnPushFindingToControls;
            ApplicationSpace.Workspace.OnRibbonBarHomeTabOptionsChanged += Workspace_OnRibbonBarHomeTabOptionsChanged;
            ApplicationSpace.Workspace.OnRibbonBarHomeTabFindingGroupOptionsChanged += Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged;
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked += EvroRixMessageBox_OnMessageBoxButtonClicked;
            ApplicationSpace.SaveFindingForm.OnSaveFindingFormButtonClicked += SaveFindingForm_OnSaveFindingFormButtonClicked;
            ApplicationSpace.NormalizeColumnForm.OnClosedForm += NormalizeColumnForm_OnClosedForm;

            // Both calibration caches start empty, so the first GetInputListForCalibration or
            // GetMetricsListForCalibration call fills them.
            m_inputsForCalibration = new List<string>();
            m_metricsForCalibration = new List<string>();
        }

        public void SetDefaultValues()
        {
            m_sortColumns.Clear();
            m_horizontalScrollPosition = 0;
            m_selectedCellColumnIndex = -1;
            m_selectedCellRowIndex = -1;
            m_inputsForCalibration.Clear();
            m_metricsForCalibration.Clear();
            m_enableCalibration = true;
            m_shift = false;
            m_newFindingContent = null;
            // Creates the tooltip that GetToolTip reads; until this runs or a hover creates one,
            // m_tip is null.
            m_tip = new ToolTip();

            dataGridViewDataTabMainGrid.DataSource = null;
            dataGridViewDataTabMainGrid.AutoGenerateColumns = true;
        }

        public ComponentFactory.Krypton.Toolkit.KryptonDataGridView GetDataGridView()
        {
            return dataGridViewDataTabMainGrid;
        }

        /// <summary>
        /// Returns the text m_tip currently attaches to the grid, which is a header description or
        /// a calibration note depending on the last hover.
        /// </summary>
        public string GetToolTip()
        {
            return m_tip.GetToolTip(dataGridViewDataTabMainGrid);
        }

        /// <summary>
        /// Passes the grid and the sort map to the current FindingContent's
        /// FillDataGridViewControl. PushFindingToDataGridControls later reads SortedColumnIndex,
        /// SortOrder and SelectedCells back from the DataGridViewControl stored under this grid's
        /// Name.
        /// </summary>
        private void Workspace_OnAddFinding(object sender, EventArgs e)
        {
            ApplicationSpace.Workspace.FindingContent.FillDataGridViewControl(dataGridViewDataTabMainGrid, m_sortColumns);
        }

        /// <summary>
        /// Reacts to a new workspace table. It drops the old sort, whose column indices refer to
        /// the previous table, rebuilds the grid, re-highlights the ribbon's selected column if the
        /// new table has it, and rebuilds the definition-name list.
        /// </summary>
        private void Workspace_OnDataGridViewDataSourceChanged(object sender, EventArgs e)
        {
            m_sortColumns.Clear();
            UpdateContext();

            if (ApplicationSpace.Workspace.DataGridDataTable != null)
            {
                if (ApplicationSpace.Workspace.DataGridDataTable.Columns.IndexOf(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName) >= 0)
                {
                    HighlightSelectedColumn(dataGridViewDataTabMainGrid);
                }
                // Reads grid cells, so it must follow UpdateContext, which binds the new table.
                ReadCostObjectNamesForCalibration(dataGridViewDataTabMainGrid);

                // Clearing the caches makes the next calibration list requests rebuild from the
                // current numeric columns.
                m_inputsForCalibration.Clear();
                m_metricsForCalibration.Clear();
            }

            // The self-assignment passes the options object back through the Workspace property
            // setter, so whatever the setter does on assignment runs even though no field changed
            // here. The same pattern recurs after each edit to ribbon options below.
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
        }

        private void Workspace_OnPushFindingToControls(object sender, EventArgs e)
        {
            PushFindingToDataGridControls();
        }

        /// <summary>
        /// Keeps column visibility and the highlighted column in line with the ribbon options.
        /// Visibility is refreshed even with no table. Highlighting is skipped when the selected
        /// column did not change or its name is not in the table (IndexOf gives -1, for example for
        /// an empty name).
        /// </summary>
        private void Workspace_OnRibbonBarHomeTabOptionsChanged(object sender, EventArgs e)
        {
            ShowHideColumns();

            if (ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                return;
            }

            int columnIndex = ApplicationSpace.Workspace.DataGridDataTable.Columns.IndexOf(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName);

            // Returning on an unchanged index means repeated option updates for the same column do
            // not reselect all its cells.
            if (columnIndex == m_selectedCellColumnIndex)
            {
                return;
            }

            m_selectedCellColumnIndex = columnIndex;

            if (m_selectedCellColumnIndex == -1)
            {
                return;
            }

            HighlightSelectedColumn(dataGridViewDataTabMainGrid);
        }

        /// <summary>
        /// Runs the create-finding flow from the ribbon button only when this grid was the last one
        /// highlighted on the active dockable page. The page's UniqueName must be a key in
        /// LastHighlightedDGVInControlsDict, or the dictionary indexer throws KeyNotFoundException.
        /// </summary>
        private void Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged(object sender, EventArgs e)
        {
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked)
            {
                string tabName = ApplicationSpace.MainForm.GetKryptonDockableWorkspace().ActivePage.UniqueName;

                if (ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[tabName].Name == dataGridViewDataTabMainGrid.Name)
                {
                    // Null sender and arguments are acceptable because the click handler uses only
                    // the stored selection indices.
                    mnuCreateDataFinding_Click(null, null);
                }
            }
        }

        /// <summary>
        /// Second half of the replace flow. The shared message box answers many callers, so the
        /// action, the answer and the originating control are all checked before
        /// m_newFindingContent is used.
        /// </summary>
        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.EvroRixMessageBox == null)
            {
                return;
            }

            if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == MessageBoxActionEnum.ReplaceMainDataGridFinding &&
                ApplicationSpace.EvroRixMessageBox.DialogResult == DialogResult.Yes &&
                ApplicationSpace.SaveFindingForm.CurrentControl == ApplicationControls.MainData)
            {
                // The new content takes the Id of the last pushed finding content before that
                // content is removed and the new one added, so the replacement carries the removed
                // content's Id.
                m_newFindingContent.Id = ApplicationSpace.Workspace.LastPushedFindingContent.Id;
                ApplicationSpace.Workspace.ProjectFindings.RemoveFindingContent(ApplicationSpace.Workspace.LastPushedFindingContent);
                ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.SaveFindingForm.Finding, m_newFindingContent);
            }
        }

        /// <summary>
        /// Handles the save dialog for this control. A Create result is added at once. A Replace
        /// result only opens a Yes/No confirmation, whose answer arrives in
        /// EvroRixMessageBox_OnMessageBoxButtonClicked. Both paths need the dialog to have been
        /// opened with ApplicationControls.MainData.
        /// </summary>
        private void SaveFindingForm_OnSaveFindingFormButtonClicked(object sender, EventArgs e)
        {
            if (ApplicationSpace.SaveFindingForm.DialogResult == DialogResult.OK && ApplicationSpace.SaveFindingForm.CurrentControl == ApplicationControls.MainData)
            {
                if (ApplicationSpace.SaveFindingForm.FindingActionEnum == FindingActionEnum.Create)
                {
                    ApplicationSpace.Workspace.AddFindingContent(ApplicationSpace.SaveFindingForm.Finding, ApplicationSpace.SaveFindingForm.FindingContent);
                }
                else if (ApplicationSpace.SaveFindingForm.FindingActionEnum == FindingActionEnum.Replace)
                {
                    // The action enum is set before Show so the button handler can tell this
                    // confirmation apart from other uses of the shared box.
                    ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = MessageBoxActionEnum.ReplaceMainDataGridFinding;
                    ApplicationSpace.EvroRixMessageBox.Show("Are you sure to replace the current finding?", "Replace Finding", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                }
            }
        }

        /// <summary>
        /// After the normalize dialog closes, applies the destination settings in
        /// Project.ColumnDstnUNC to the column at m_selectedCellColumnIndex, which the header
        /// right-click that opened the dialog set. There are three cases: a changed value type
        /// relabels the column, ApplyConversion converts every stored value, and otherwise only the
        /// unit metadata is relabelled. Each case ends by handing the column's UnitConversion to
        /// the project's name map.
        /// </summary>
        private void NormalizeColumnForm_OnClosedForm(object sender, EventArgs e)
        {
            string colName = ApplicationSpace.Workspace.DataGridDataTable.Columns[m_selectedCellColumnIndex].ColumnName;
            // The grid tables are keyed by colName, while the cost-object updates below take the
            // unmangled name.
            string unMangledColName = ApplicationSpace.Workspace.Project.GetUnMangledColumnName(colName, false);

            UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(colName);

            // A Kind change goes to the cost objects first, compared against the column's Kind
            // before any branch below overwrites it. A Copy of the destination settings is passed.
            if (unitConversion.Kind != ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind)
            {
                ApplicationSpace.Workspace.UpdateKindInCostObjects(ApplicationSpace.Workspace.Project.CostObjects, unMangledColName, unitConversion, ApplicationSpace.Workspace.Project.ColumnDstnUNC.Copy());
            }

            // With a different value type, values are not converted. The column takes on every
            // destination setting and the cost objects' data type is updated.
            if (unitConversion.ValueTypeShortName != ApplicationSpace.Workspace.Project.ColumnDstnUNC.ValueTypeShortName)
            {
                unitConversion.ValueTypeShortName = ApplicationSpace.Workspace.Project.ColumnDstnUNC.ValueTypeShortName;
                unitConversion.Unit = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Unit;
                unitConversion.CountryCode = ApplicationSpace.Workspace.Project.ColumnDstnUNC.CountryCode;
                unitConversion.EconomicBaseYear = ApplicationSpace.Workspace.Project.ColumnDstnUNC.EconomicBaseYear;
                unitConversion.Kind = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind;

                ApplicationSpace.Workspace.UpdateDataTypeInCostObjects(ApplicationSpace.Workspace.Project.CostObjects, unMangledColName, unitConversion);
            }
            else if (ApplicationSpace.Workspace.Project.ApplyConversion)
            {
                // The source description keeps the column's current type, unit, country and base
                // year, but already takes the destination Kind, matching the Kind update applied
                // above.
                UnitConversion fromUnitConversion = new UnitConversion();

                fromUnitConversion.ValueTypeShortName = unitConversion.ValueTypeShortName; //become same
                fromUnitConversion.Unit = unitConversion.Unit;
                fromUnitConversion.CountryCode = unitConversion.CountryCode;
                fromUnitConversion.EconomicBaseYear = unitConversion.EconomicBaseYear;
                fromUnitConversion.Kind = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind;

                // The target description takes everything from the destination settings. Both
                // objects are reused for every row, and only Value changes between rows.
                UnitConversion toUnitConversion = new UnitConversion();
                toUnitConversion.ValueTypeShortName = ApplicationSpace.Workspace.Project.ColumnDstnUNC.ValueTypeShortName;
                toUnitConversion.Kind = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind;
                toUnitConversion.Unit = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Unit;
                toUnitConversion.CountryCode = ApplicationSpace.Workspace.Project.ColumnDstnUNC.CountryCode;
                toUnitConversion.EconomicBaseYear = ApplicationSpace.Workspace.Project.ColumnDstnUNC.EconomicBaseYear;
                
                // Converts the column in the database table, the grid table and the unsorted
                // snapshot. Empty cells stay empty: DBNull and empty text both give "" from
                // ToString. Every other value is parsed as a double, passed through ConvertUnits,
                // and read back from toUnitConversion.Value into the row.
                foreach (DataRow row in ApplicationSpace.Workspace.EvroRixDBDataTable.Rows)
                {
                    string foundValueStr = row[colName].ToString();

                    if (foundValueStr == "")
                    {
                        continue;
                    }

                    fromUnitConversion.Value = Convert.ToDouble(foundValueStr);

                    ApplicationSpace.DataUnitConversionEngine.ConvertUnits(fromUnitConversion, toUnitConversion);                    
                    row[colName] = toUnitConversion.Value;
                }

                foreach (DataRow row in ApplicationSpace.Workspace.DataGridDataTable.Rows)
                {
                    string valueStr = row[colName].ToString();

                    if (valueStr == "")
                    {
                        continue;
                    }

                    fromUnitConversion.Value = Convert.ToDouble(valueStr);

                    ApplicationSpace.DataUnitConversionEngine.ConvertUnits(fromUnitConversion, toUnitConversion);
                    row[colName] = toUnitConversion.Value;
                }

                // The unsorted copy exists only after a sort. When present it is converted too, so
                // a later RemoveSort restores values in the new unit.
                if (ApplicationSpace.Workspace.UnsortedDataGridTable != null)
                {
                    foreach (DataRow row in ApplicationSpace.Workspace.UnsortedDataGridTable.Rows)
                    {
                        string valueStr = row[colName].ToString();

                        if (valueStr == "")
                        {
                            continue;
                        }

                        fromUnitConversion.Value = Convert.ToDouble(valueStr);

                        ApplicationSpace.DataUnitConversionEngine.ConvertUnits(fromUnitConversion, toUnitConversion);
                        row[colName] = toUnitConversion.Value;
                    }
                }

                // Model values and filter bounds receive the same from/to pair, so they are
                // expressed in the column's new unit as well.
                ApplicationSpace.Workspace.UpdateValueInModel(colName, unMangledColName, fromUnitConversion, toUnitConversion);
                ApplicationSpace.Workspace.UpdateFilterCondition(colName, fromUnitConversion, toUnitConversion);

                // The column's stored description switches to the destination unit once its values
                // are in that unit; ValueTypeShortName already matches in this branch.
                unitConversion.Unit = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Unit;
                unitConversion.CountryCode = ApplicationSpace.Workspace.Project.ColumnDstnUNC.CountryCode;
                unitConversion.EconomicBaseYear = ApplicationSpace.Workspace.Project.ColumnDstnUNC.EconomicBaseYear;
                unitConversion.Kind = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind;

                // Re-runs the search over the converted values, then scrolls the converted column
                // into view; row -1 leaves the vertical position alone.
                ApplicationSpace.SearchUserControl.DoSearch();
                
                int columnIndex = ApplicationSpace.Workspace.DataGridDataTable.Columns.IndexOf(colName);
                DisplayHiddenCell(dataGridViewDataTabMainGrid, -1, columnIndex);
            }
            else
            {
                // Without conversion, the column is relabelled to the destination Kind, unit,
                // country and base year while its numbers stay as they are.
                unitConversion.Kind = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind;
                unitConversion.Unit = ApplicationSpace.Workspace.Project.ColumnDstnUNC.Unit;
                unitConversion.CountryCode = ApplicationSpace.Workspace.Project.ColumnDstnUNC.CountryCode;
                unitConversion.EconomicBaseYear = ApplicationSpace.Workspace.Project.ColumnDstnUNC.EconomicBaseYear;
            }

            // Every branch ends here, passing the updated UnitConversion to the project's
            // name-to-UNC map.
            ApplicationSpace.Workspace.UpdateNameToUNCDictInProject(colName, unMangledColName, unitConversion);
        }

        /// <summary>
        /// Rebinds the grid to the workspace table and refreshes the page title and the calibration
        /// button. Unbinding and clearing columns first lets the new table's schema generate a
        /// fresh column set. A table of 250 rows gives the title "Data ( 250 rows )"; with no table
        /// the title is "Data" and calibration is disabled.
        /// </summary>
        private void UpdateContext()
        {
            ShowHideControls();
            dataGridViewDataTabMainGrid.DataSource = null;
            dataGridViewDataTabMainGrid.Columns.Clear();

            if (ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                m_selectedCellColumnIndex = -1;
                PageTitle = "Data";
                m_enableCalibration = false;
            }
            else
            {
                m_enableCalibration = ApplicationSpace.Workspace.EvroRixDBDataTable != null;
                // Order matters: columns must exist before visibility is applied, row headers are
                // numbered after binding, and calibration colours go on last over the bound cells.
                SetDataSource(dataGridViewDataTabMainGrid, ApplicationSpace.Workspace.DataGridDataTable);
                ShowHideColumns();
                SetRowNumber(dataGridViewDataTabMainGrid);
                HandleCalibratedColumn();
                PageTitle = "Data ( " + ApplicationSpace.Workspace.DataGridDataTable.Rows.Count.ToString() + " rows )";
            }

            // The flag is written into the calibration options, and the object is reassigned
            // through its setter as with the home tab options.
            ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonEnabled = m_enableCalibration;
            ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions = ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions;
        }

        /// <summary>
        /// Restores a finding's saved grid state. It looks up the DataGridViewControl stored under
        /// this grid's Name, re-applies its sort or clears sorting, then reselects its cells. A
        /// missing finding, a missing entry or a null entry leaves the grid untouched.
        /// </summary>
        private void PushFindingToDataGridControls()
        {
            FindingContent findingContent = ApplicationSpace.Workspace.FindingContent;

            if (findingContent == null)
            {
                return;
            }

            if (!findingContent.DataGridViewControlDict.ContainsKey(dataGridViewDataTabMainGrid.Name))
            {
                return;
            }

            DataGridViewControl dgvControl = findingContent.DataGridViewControlDict[dataGridViewDataTabMainGrid.Name];

            if (dgvControl == null)
            {
                return;
            }

            // Index -1 or SortOrder.None means the finding was saved unsorted, so any current sort
            // is removed.
            if (dgvControl.SortedColumnIndex == -1 || dgvControl.SortOrder == SortOrder.None)
            {
                RemoveSort();
            }
            else
            {
                m_sortColumns.Clear();
                // SortDataGrid flips an existing entry, so the opposite of the wanted order is
                // stored first. For a saved Ascending sort, Descending is stored, the simulated
                // left click flips it back to Ascending, and the table is sorted that way.
                SortOrder sortOrderNotUsedForSorting = dgvControl.SortOrder;

                switch (dgvControl.SortOrder)
                {
                    case SortOrder.Ascending:
                        sortOrderNotUsedForSorting = SortOrder.Descending;
                        break;
                    case SortOrder.Descending:
                        sortOrderNotUsedForSorting = SortOrder.Ascending;
                        break;
                }

                m_sortColumns.Add(dgvControl.SortedColumnIndex, sortOrderNotUsedForSorting);
                ColumnHeaderLeftClick(dataGridViewDataTabMainGrid, dgvControl.SortedColumnIndex);

                // With a sort applied but no saved cells, nothing is selected; otherwise selection
                // continues below.
                if (dgvControl.SelectedCells.SelectedCellList.Count == 0)
                {
                    return;
                }
            }

            // Saved cells are reapplied by row and column index against the freshly sorted rows.
            dataGridViewDataTabMainGrid.ClearSelection();

            //select the first cell first in order to make view jump to cell
            bool isFirst = true;

            // The first valid cell goes through MimicClickCell, so stored indices, ribbon options
            // and scrolling follow it. Later cells are only marked selected, which extends the
            // selection.
            foreach (DataGridViewControl.SelectedCellClass selectedCell in dgvControl.SelectedCells.SelectedCellList)
            {
                DataGridViewCell dataGridViewCell = null;

                // An index outside the current grid throws on lookup; the catch leaves the cell
                // null and that saved cell is skipped.
                try
                {
                    dataGridViewCell = dataGridViewDataTabMainGrid.Rows[selectedCell.RowIndex].Cells[selectedCell.ColumnIndex];
                }
                catch (Exception ex)
                {
                }

                if (dataGridViewCell != null)
                {
                    if (isFirst)
                    {
                        MimicClickCell(selectedCell.ColumnIndex, selectedCell.RowIndex);
                        isFirst = false;
                    }
                    else
                    {
                        dataGridViewCell.Selected = true;
                    }
                }
            }
        }

        /// <summary>
        /// Replays a left mouse-down on a cell through the grid's own handler, so stored indices
        /// and ribbon options update as for a real click. The loop then deselects every other cell,
        /// leaving only the target selected before it is scrolled into view.
        /// </summary>
        private void MimicClickCell(int columnIndex, int rowIndex)
        {
            // Left button with zero clicks and zero coordinates; the handler reads only the button
            // and the cell indices.
            MouseEventArgs meArgs = new MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0);
            DataGridViewCellMouseEventArgs dgvArgs = new DataGridViewCellMouseEventArgs(columnIndex, rowIndex, 0, 0, meArgs);
            dataGridViewDataTabMainGrid_CellMouseDown(dataGridViewDataTabMainGrid, dgvArgs);
            //execute this last for cell clicked to be selected

            foreach (DataGridViewCell dataGridViewCell in dataGridViewDataTabMainGrid.SelectedCells)
            {
                if (dataGridViewCell.RowIndex != rowIndex || dataGridViewCell.ColumnIndex != columnIndex)
                {
                    dataGridViewCell.Selected = false;
                }
            }

            DisplayHiddenCell(dataGridViewDataTabMainGrid, rowIndex, columnIndex);
            //call again after applying scroll
            EnableCreateFindingIfPossible(dataGridViewDataTabMainGrid);
        }

        /// <summary>
        /// Scrolls a visible but off-screen row or column into view by making it the first
        /// displayed one, then renumbers row headers. Passing -1 skips that axis.
        /// </summary>
        private void DisplayHiddenCell(DataGridView dgv, int rowIndex, int columnIndex)
        {
            if (rowIndex > 0 && dgv.Rows[rowIndex].Visible && !dgv.Rows[rowIndex].Displayed)
            {
                dgv.FirstDisplayedScrollingRowIndex = rowIndex;
            }

            if (columnIndex > 0 && dgv.Columns[columnIndex].Visible && !dgv.Columns[columnIndex].Displayed)
            {
                dgv.FirstDisplayedScrollingColumnIndex = columnIndex;
            }
            // Because renumbering happens here, every caller that scrolls also refreshes header
            // numbers.
            SetRowNumber(dgv);
        }

        /// <summary>
        /// Builds replacement content from the selected cell for the currently loaded finding and
        /// opens the save dialog in Replace mode. Confirmation then runs through
        /// SaveFindingForm_OnSaveFindingFormButtonClicked and the message box handler. Both
        /// selection indices must be at least 0.
        /// </summary>
        private void mnuReplaceDataFinding_Click(object sender, EventArgs e)
        {
            if (m_selectedCellColumnIndex < 0 || m_selectedCellRowIndex < 0)
            {
                return;
            }

            string selectedCostObjectName = dataGridViewDataTabMainGrid.Rows[m_selectedCellRowIndex].Cells["Name"].FormattedValue.ToString();
            string selectedColumnName = dataGridViewDataTabMainGrid.Columns[m_selectedCellColumnIndex].Name;

            // The content goes into m_newFindingContent rather than a local because the message
            // box handler finishes the replacement later. Its name joins the row's Name cell and
            // the column name: row "Alpha" in column "Cost" gives "Alpha --- Cost".
            m_newFindingContent = new FindingContent(ApplicationSpace.Workspace.FindingContent.FindingId);
            m_newFindingContent.Name = selectedCostObjectName + " --- " + selectedColumnName;
            m_newFindingContent.ColumnName = selectedColumnName;
            m_newFindingContent.Value = Convert.ToDouble(dataGridViewDataTabMainGrid.Rows[m_selectedCellRowIndex].Cells[m_selectedCellColumnIndex].Value);
            m_newFindingContent.Method = GlobalDefinitions.FindingMethodDict["Data"];
            m_newFindingContent.Type = "Data Point";
            m_newFindingContent.RSquare = null;
            m_newFindingContent.StdEOrStdD = null;

            ApplicationSpace.SaveFindingForm.Finding = ApplicationSpace.Workspace.GetFinding(m_newFindingContent.FindingId).Copy();
            ApplicationSpace.SaveFindingForm.FindingContent = m_newFindingContent;
            ApplicationSpace.SaveFindingForm.FindingActionEnum = FindingActionEnum.Replace;
            ApplicationSpace.SaveFindingForm.CurrentControl = ApplicationControls.MainData;
            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        /// <summary>
        /// Creates a new data-point finding from the single selected numeric cell and opens the
        /// save dialog in Create mode. It is also reached from the ribbon create button with null
        /// arguments.
        /// </summary>
        private void mnuCreateDataFinding_Click(object sender, EventArgs e)
        {
            if (m_selectedCellColumnIndex < 0 || m_selectedCellRowIndex < 0)
            {
                return;
            }

            string selectedCostObjectName = dataGridViewDataTabMainGrid.Rows[m_selectedCellRowIndex].Cells["Name"].FormattedValue.ToString();
            string selectedColumnName = dataGridViewDataTabMainGrid.Columns[m_selectedCellColumnIndex].Name;

            Finding finding = new Finding();

            // A finding chosen on the ribbon supplies the Id, so the new content joins that
            // finding; Guid.Empty means none is chosen and the new Finding keeps its own Id.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId != Guid.Empty)
            {
                finding.Id = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.FindingId;
            }
            
            FindingContent findingContent = new FindingContent(finding.Id);
            findingContent.Name = selectedCostObjectName + " --- " + selectedColumnName;
            findingContent.ColumnName = selectedColumnName;
            // The cell value is unboxed directly to double, so the cell must hold a double;
            // CanCreateFinding, which gates this menu, requires a float column type.
            findingContent.Value = (double)dataGridViewDataTabMainGrid.Rows[m_selectedCellRowIndex].Cells[m_selectedCellColumnIndex].Value;
            findingContent.Method = FindingMethodDict["Data"];
            findingContent.Type = "Data Point";
            findingContent.RSquare = null;
            findingContent.StdEOrStdD = null;

            ApplicationSpace.SaveFindingForm.Finding = finding;
            ApplicationSpace.SaveFindingForm.FindingContent = findingContent;
            ApplicationSpace.SaveFindingForm.FindingActionEnum = FindingActionEnum.Create;
            ApplicationSpace.SaveFindingForm.CurrentControl = ApplicationControls.MainData;
            ApplicationSpace.SaveFindingForm.ShowDialog();
        }

        /// <summary>
        /// Exports the selected row to an .xlsx file. RowHeaderClicked with the left button first
        /// selects the whole row and updates ribbon options without showing a menu.
        /// </summary>
        private void mnuExportToExcel_Click(object sender, EventArgs e)
        {
            if (m_selectedCellRowIndex < 0)
            {
                return;
            }

            RowHeaderClicked(m_selectedCellRowIndex, MouseButtons.Left);
            string selectedCostObjectName = dataGridViewDataTabMainGrid.Rows[m_selectedCellRowIndex].Cells["Name"].FormattedValue.ToString();
            // Builds a one-row table from DataGridDataTable at m_selectedCellRowIndex, which
            // relies on grid rows and table rows sharing order; SortDataGrid rebinds the sorted
            // table, so they do.
            DataTable selectedDataTable = GenerateCostObjectDataTable();

            if (selectedDataTable == null)
            {
                ApplicationSpace.EvroRixMessageBox.Show("Export To Excel failed. Missing \"Name\" or \"Definitions Name\" columns!!!", "Export To Excel", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // A copy is kept on the workspace, and that copy is what gets written to the file.
            ApplicationSpace.Workspace.CostObjectDataTable = selectedDataTable.Copy();
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "Microsoft Excel File|*.xlsx";
            saveFileDialog.Title = "Export To Excel File";
            // The file name defaults to the row's Name value.
            saveFileDialog.FileName = selectedCostObjectName;

            if (saveFileDialog.ShowDialog() == DialogResult.OK)
            {
                GlobalDefinitions.DataTableToExcelFile(ApplicationSpace.Workspace.CostObjectDataTable, saveFileDialog.FileName);
            }
        }

        /// <summary>
        /// Copies the selection without header text; the with-header variant below differs only in
        /// the copy mode.
        /// </summary>
        private void mnuCopy_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(dataGridViewDataTabMainGrid, DataGridViewClipboardCopyMode.EnableWithoutHeaderText);
        }

        private void mnuCopyWithHeader_Click(object sender, EventArgs e)
        {
            GlobalDefinitions.CopyDataGridViewToClipboard(dataGridViewDataTabMainGrid, DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText);
        }

        private void mnuRemoveSort_Click(object sender, EventArgs e)
        {
            RemoveSort();
        }

        /// <summary>
        /// Opens the normalize dialog for the right-clicked column.
        /// NormalizeColumnForm_OnClosedForm applies the result and reads the same
        /// m_selectedCellColumnIndex, so that index must not change while the modal dialog is open.
        /// </summary>
        public void mnuNormalize_Click(object sender, EventArgs e)
        {
            ApplicationSpace.NormalizeColumnForm.ColumnName = ApplicationSpace.Workspace.DataGridDataTable.Columns[m_selectedCellColumnIndex].ColumnName;
            ApplicationSpace.NormalizeColumnForm.ShowDialog();
        }

        /// <summary>
        /// Adds a filter condition on the right-clicked column that keeps rows with a value, then
        /// searches. Numbers and dates use a min/max range over non-null values; text uses the list
        /// of distinct non-null values. For number and date columns, an existing condition is left
        /// as it is.
        /// </summary>
        public void mnuSelectNonEmptyValues_Click(object sender, EventArgs e)
        {
            DataColumn dataColumn = ApplicationSpace.Workspace.DataGridDataTable.Columns[m_selectedCellColumnIndex];
            Type dataType = dataColumn.DataType;
            string colName = dataColumn.ColumnName;

            GlobalDefinitions.ParentItem parentItem = new GlobalDefinitions.ParentItem();
            parentItem.Name = colName;

            if (dataType == typeof(double))
            {
                parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Number"];

                if (ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions.ContainsKey(parentItem))
                {
                    return;
                }

                // Min starts at MaxValue and max at MinValue, so the first value sets both. If
                // every value is null they stay unchanged and no condition is added. Values 3,
                // null, 7 give the range 3 to 7.
                double min = double.MaxValue;
                double max = double.MinValue;

                foreach (DataRow row in ApplicationSpace.Workspace.DataGridDataTable.Rows)
                {
                    double? value = row.Field<double?>(colName);

                    if (value != null && value != double.NaN)
                    {
                        double val = (double)value;
                        min = Math.Min(min, val);
                        max = Math.Max(max, val);
                    }
                }

                if (min != double.MaxValue && max != double.MinValue)
                {
                    GlobalDefinitions.ChildItem childItem = new GlobalDefinitions.ChildItem();
                    childItem.Min = min;
                    childItem.Max = max;
                    GlobalDefinitions.UpdateFilterConditionAndSearch(parentItem, childItem);
                }
            }
            else if (dataType == typeof(string))
            {
                parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Text"];

                if (ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions.ContainsKey(parentItem))
                {
                    GlobalDefinitions.ChildItem childItem = ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions[parentItem];

                    // An existing text filter that includes EmptyValue just loses that entry and
                    // is reapplied; if EmptyValue is its only entry, the filter is left alone.
                    if (childItem.NameList.Contains(GlobalDefinitions.EmptyValue))
                    {
                        if (childItem.NameList.Count == 1)
                        {
                            return;
                        }

                        childItem.NameList.Remove(GlobalDefinitions.EmptyValue);
                        GlobalDefinitions.UpdateFilterConditionAndSearch(parentItem, childItem);
                        return;
                    }
                }

                // Groups rows by the column's text to get distinct values; Field<string> yields
                // null for DBNull, and that null group is dropped below.
                var distinctValues = from a in ApplicationSpace.Workspace.DataGridDataTable.AsEnumerable()
                                     group a by a.Field<string>(colName) into grp
                                     select new
                                     {
                                         Key = grp.Key
                                     };

                HashSet<string> nonEmptyStringSet = new HashSet<string>();

                foreach (var value in distinctValues)
                {
                    if (value.Key != null)
                    {
                        string str = value.Key.ToString();

                        if (!nonEmptyStringSet.Contains(str))
                        {
                            nonEmptyStringSet.Add(str);
                        }
                    }
                }

                // An all-empty column leaves the set empty and adds no filter.
                if (nonEmptyStringSet.Count > 0)
                {
                    GlobalDefinitions.ChildItem childItem = new GlobalDefinitions.ChildItem();
                    childItem.NameList.AddRange(nonEmptyStringSet);
                    GlobalDefinitions.UpdateFilterConditionAndSearch(parentItem, childItem);
                }
            }
            else if (dataType == typeof(DateTime))
            {
                parentItem.ValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Date"];

                if (ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions.ContainsKey(parentItem))
                {
                    return;
                }

                // Same seeding as the numeric case: the first non-null date replaces both bounds,
                // and an all-null column adds no filter.
                DateTime minDate = DateTime.MaxValue;
                DateTime maxDate = DateTime.MinValue;

                foreach (DataRow row in ApplicationSpace.Workspace.DataGridDataTable.Rows)
                {
                    DateTime? value = row.Field<DateTime?>(colName);

                    if (value != null)
                    {
                        DateTime dateTimeValue = (DateTime)value;

                        if (DateTime.Compare(maxDate, dateTimeValue) < 0)
                        {
                            maxDate = dateTimeValue;
                        }

                        if (DateTime.Compare(dateTimeValue, minDate) < 0)
                        {
                            minDate = dateTimeValue;
                        }
                    }
                }

                if (minDate != DateTime.MaxValue && maxDate != DateTime.MinValue)
                {
                    GlobalDefinitions.ChildItem childItem = new GlobalDefinitions.ChildItem();
                    childItem.StartDate = minDate;
                    childItem.EndDate = maxDate;
                    GlobalDefinitions.UpdateFilterConditionAndSearch(parentItem, childItem);
                }
            }
        }        

        /// <summary>
        /// Opens the calibration dialog for the right-clicked calibrated column.
        /// CalibrateFindingsButtonClicked is true only while the modal dialog is open, and the
        /// action enum goes back to Create afterwards, so the flags hold these values only during
        /// this dialog.
        /// </summary>
        public void mnuCalibrateSettings_Click(object sender, EventArgs e)
        {
            ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked = true;
            ApplicationSpace.CalibrateFindingsForm.CurrentControl = ApplicationControls.Findings;
            ApplicationSpace.CalibrateFindingsForm.FindingActionEnum = FindingActionEnum.Calibrate;
            ApplicationSpace.CalibrateFindingsForm.ReRun = true;
            string columnName = ApplicationSpace.Workspace.DataGridDataTable.Columns[m_selectedCellColumnIndex].ColumnName;
            ApplicationSpace.CalibrateFindingsForm.SelectedColName = columnName;
            ApplicationSpace.CalibrateFindingsForm.ShowDialog();
            ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked = false;
            ApplicationSpace.CalibrateFindingsForm.FindingActionEnum = FindingActionEnum.Create;
        }

        /// <summary>
        /// Hides the column that ColumnHeaderRightClick recorded in ColumnToChangeVisibility; an
        /// empty name does nothing. Reassigning the options sends the change through the setter.
        /// </summary>
        private void mnuHideColumn_Click(object sender, EventArgs e)
        {
            if (string.IsNullOrEmpty(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ColumnToChangeVisibility))
            {
                return;
            }

            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ChangeColumnVisibility(false);
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
        }

        /// <summary>
        /// Builds a one-row export table from the selected table row. Clone copies the schema only,
        /// ImportRow adds the row's values, the Id column is dropped, and each column is renamed
        /// with its unit information.
        /// </summary>
        private DataTable GenerateCostObjectDataTable()
        {
            DataTable costObjectDataTable = new DataTable();
            costObjectDataTable = ApplicationSpace.Workspace.DataGridDataTable.Clone();
            DataRow dataRow = ApplicationSpace.Workspace.DataGridDataTable.Rows[m_selectedCellRowIndex];
            costObjectDataTable.ImportRow(dataRow);

            // The primary key is cleared first because DataColumnCollection.Remove refuses a
            // column that belongs to a primary key constraint.
            costObjectDataTable.PrimaryKey = null;
            costObjectDataTable.Columns.Remove("Id");

            foreach (DataColumn dataColumn in costObjectDataTable.Columns)
            {
                dataColumn.ColumnName = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(dataColumn.ColumnName, false);
            }

            return costObjectDataTable;
        }

        /// <summary>
        /// Returns true only when both the Name and the Definition Name columns exist in the given
        /// table.
        /// </summary>
        private bool ValidateCostObjectDataTable(DataTable dt)
        {
            if (dt.Columns.IndexOf("Name") < 0)
            {
                return false;
            }

            if (dt.Columns.IndexOf("Definition Name") < 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// The no-data label appears only when a property table exists with zero rows and no grid
        /// table is loaded. It is reparented to the grid so it is drawn inside the grid.
        /// </summary>
        private void ShowHideControls()
        {
            if (ApplicationSpace.Workspace.TreeViewPropertyDataTable != null &&
                ApplicationSpace.Workspace.TreeViewPropertyDataTable.Rows.Count == 0 &&
                ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                kryptonLabelNoDataAvailable.Visible = true;
                kryptonLabelNoDataAvailable.Parent = dataGridViewDataTabMainGrid;
            }
            else
            {
                kryptonLabelNoDataAvailable.Visible = false;
            }
        }

        /// <summary>
        /// Sets each grid column visible exactly when its name is in the non-hidden list for the
        /// table; hidden columns also lose their highlighted cells.
        /// </summary>
        private void ShowHideColumns()
        {
            List<string> selectedNames = GlobalDefinitions.GetNonHiddenColumnList(ApplicationSpace.Workspace.DataGridDataTable);

            foreach (DataGridViewColumn column in dataGridViewDataTabMainGrid.Columns)
            {
                if (selectedNames.Contains(column.Name))
                {
                    column.Visible = true;
                }
                else
                {
                    column.Visible = false;
                    GlobalDefinitions.ClearColumnHighlightCells(column);
                }
            }
        }

        /// <summary>
        /// Writes 1-based numbers into row headers, so row index 0 shows "1". It runs after every
        /// rebind, sort and scroll because header values belong to the displayed rows.
        /// </summary>
        public void SetRowNumber(DataGridView dgv)
        {
            foreach (DataGridViewRow row in dgv.Rows)
            {
                row.HeaderCell.Value = string.Format("{0}", row.Index + 1);
            }
        }

        /// <summary>
        /// Selects a calibrated column by simulating a click on its cell in row index 1, the second
        /// row, so the grid needs at least two rows. A missing name gives index -1, which the mouse
        /// handler ignores after styling.
        /// </summary>
        public void SelectNewCalibratedColumn(string colName)
        {
            int columnIndex = ApplicationSpace.Workspace.DataGridDataTable.Columns.IndexOf(colName);
            MimicClickCell(columnIndex, 1);
        }

        /// <summary>
        /// Paints calibration results onto every visible calibrated column. Each row's Id is looked
        /// up in the column's DataCalibrationStatus: FoundValue and ids absent from the dictionary
        /// become GreenYellow, and NotFoundValue becomes OrangeRed. Cell styles are set one by one,
        /// so the cost grows with rows times calibrated columns, and this runs after every
        /// highlight and every cell mouse leave.
        /// </summary>
        public void HandleCalibratedColumn()
        {
            List<string> nonHiddenColumnNames = GlobalDefinitions.GetNonHiddenColumnList(ApplicationSpace.Workspace.DataGridDataTable);
            Dictionary<string, CalibrationStatus> calibrationStatusDict = new Dictionary<string, CalibrationStatus>();


            foreach (DataGridViewColumn column in this.dataGridViewDataTabMainGrid.Columns)
            {
                if (nonHiddenColumnNames.Contains(column.Name))
                {
                    UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(column.Name);

                    if (unitConversion != null && unitConversion.CalibColumnInfo.Calibrated)
                    {
                        FindingCalibrationContent fcContent = ApplicationSpace.CalibrateFindingsForm.CalibrationContent(column.Name);

                        if (fcContent != null)
                        {
                            calibrationStatusDict = fcContent.DataCalibrationStatus;
                        }

                        foreach (DataGridViewRow row in dataGridViewDataTabMainGrid.Rows)
                        {                            
                            // Row ids are compared as strings, so the dictionary keys must use the
                            // Id values' ToString form.
                            string id = row.Cells["Id"].Value.ToString();

                            if (calibrationStatusDict.ContainsKey(id))
                            {
                                if (calibrationStatusDict[id] == CalibrationStatus.FoundValue)
                                {
                                    row.Cells[column.Index].Style.BackColor = Color.GreenYellow;
                                }
                                else if (calibrationStatusDict[id] == CalibrationStatus.NotFoundValue)
                                {
                                    row.Cells[column.Index].Style.BackColor = Color.OrangeRed;
                                }
                                else if (calibrationStatusDict[id] == CalibrationStatus.NotFoundValue)
                                {
                                    row.Cells[column.Index].Style.BackColor = Color.Yellow;
                                }
                            }
                            else
                            {
                                row.Cells[column.Index].Style.BackColor = Color.GreenYellow;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fills the workspace's CostObjectDefinitionNames with each distinct Definition Name in
        /// the grid, each mapped to false. The list is cleared only when that column is non-hidden;
        /// otherwise the earlier names remain.
        /// </summary>
        public void ReadCostObjectNamesForCalibration(DataGridView dgv)
        {
            List<string> nonHiddenColumnNames = GlobalDefinitions.GetNonHiddenColumnList(ApplicationSpace.Workspace.DataGridDataTable);
            string costObjectDefinitionColumn = "Definition Name";

            if (nonHiddenColumnNames.Contains(costObjectDefinitionColumn))
            {
                ApplicationSpace.Workspace.CostObjectDefinitionNames.Clear();

                if (dataGridViewDataTabMainGrid.Columns.Contains(costObjectDefinitionColumn))
                {
                    int definitionNameColumnIndex = dataGridViewDataTabMainGrid.Columns[costObjectDefinitionColumn].Index;

                    foreach (DataGridViewRow row in dgv.Rows)
                    {                        
                        string definitionName = dgv.Rows[row.Index].Cells[costObjectDefinitionColumn].Value.ToString();

                        // Duplicates across rows are skipped, so each definition name appears
                        // once.
                        if (!ApplicationSpace.Workspace.CostObjectDefinitionNames.ContainsKey(definitionName))
                        {
                            ApplicationSpace.Workspace.CostObjectDefinitionNames.Add(definitionName, false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sorts the table by one column and rebinds it. Clicking the sorted column again toggles
        /// its order. A new column starts Ascending, replaces any earlier sort entry, and snapshots
        /// the current table into UnsortedDataGridTable. Repeat clicks on the same column do not
        /// retake the snapshot, so it keeps the order from before the first click.
        /// </summary>
        private void SortDataGrid(DataGridView dgv, int columnIndex)
        {
            dataGridViewDataTabMainGrid.Columns[columnIndex].SortMode = DataGridViewColumnSortMode.Automatic;

            if (m_sortColumns.ContainsKey(columnIndex))
            {
                if (m_sortColumns[columnIndex] == SortOrder.Descending)
                {
                    m_sortColumns[columnIndex] = SortOrder.Ascending;
                }
                else
                {
                    m_sortColumns[columnIndex] = SortOrder.Descending;
                }
            }
            else
            {
                m_sortColumns.Clear();
                m_sortColumns.Add(columnIndex, SortOrder.Ascending);
                ApplicationSpace.Workspace.UnsortedDataGridTable = ApplicationSpace.Workspace.DataGridDataTable.Copy();
            }

            SortOrder sortOrder = m_sortColumns[columnIndex];

            RowComparer rowComparer = new RowComparer();
            rowComparer.SortColumns = m_sortColumns;

            // OrderBy is a stable sort, so rows that compare equal keep their relative order; the
            // result becomes a new table that replaces DataGridDataTable.
            var orderedRows = ApplicationSpace.Workspace.DataGridDataTable.AsEnumerable().OrderBy(q => q, rowComparer);
            ApplicationSpace.Workspace.DataGridDataTable = orderedRows.AsDataView().ToTable();
            m_sortColumns[columnIndex] = sortOrder;

            SetDataSource(dgv, ApplicationSpace.Workspace.DataGridDataTable);
            

            // The sort arrow is set by hand because the sorting happens on the table, not through
            // the grid.
            dgv.Columns[columnIndex].HeaderCell.SortGlyphDirection = sortOrder;
            SetRowNumber(dgv);
        }

        /// <summary>
        /// Re-evaluates the create finding button once a click completes.
        /// </summary>
        public void dataGridViewDataTabMainGrid_CellMouseUp(object sender, DataGridViewCellMouseEventArgs e)
        {
            KryptonDataGridView dgv = sender as KryptonDataGridView;
            EnableCreateFindingIfPossible(dgv);
        }

        /// <summary>
        /// Central cell click handler, also replayed by MimicClickCell. It first marks this grid as
        /// the last highlighted on the Data page and restyles it, for header clicks too. A left
        /// click on a cell then selects it and publishes the column and row to the ribbon; a right
        /// click builds the context menu.
        /// </summary>
        public void dataGridViewDataTabMainGrid_CellMouseDown(object sender, DataGridViewCellMouseEventArgs e)
        {
            if (sender == null)
            {
                return;
            }

            KryptonDataGridView dgv = sender as KryptonDataGridView;
            GlobalDefinitions.SetLastHighlightedDGV("Data", dgv);
            GlobalDefinitions.SetDataGridViewControlGridStylesInSingleControl(ApplicationSpace.MainDataGridUserControl, dgv);

            // Header clicks, with index -1, stop here; the header handlers deal with them.
            if (e.RowIndex < 0 || e.ColumnIndex < 0)
            {
                return;
            }

            if (e.Button == MouseButtons.Left)
            {
                //////////////////////EnableLicense
                if ((!ApplicationSpace.IsLicensed) && ApplicationSpace.Workspace.Project.MessageEnum == MessageEnum.BroadCastMessage)
                {
                    // Unlicensed sessions in broadcast-message mode ignore left clicks after the
                    // styling above.
                    return;
                }
                //////////////////////EnableLicense

                GlobalDefinitions.SelectDataGridViewCell(dgv, e.RowIndex, e.ColumnIndex, m_shift);
                m_selectedCellRowIndex = e.RowIndex;
                m_selectedCellColumnIndex = e.ColumnIndex;

                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ClearColumnRowSelection();
                Type columnType = dgv.Columns[e.ColumnIndex].ValueType;

                // Only double and long columns become the ribbon's selected column; other types
                // clear it.
                if ((columnType != typeof(double)) && (columnType != typeof(long))) //only double or long
                {
                    ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = "";
                }
                else
                {
                    ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = dgv.Columns[e.ColumnIndex].Name;
                }

                // The Id cell must hold a Guid, since it is cast directly.
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId = (Guid)dgv.Rows[e.RowIndex].Cells["Id"].Value;
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
                // Styles are applied across the main form's controls using the grid just recorded
                // for the Data page.
                GlobalDefinitions.SetDataGridViewControlGridStylesInControls(ApplicationSpace.MainForm.Controls, ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict["Data"]);
            }

            if (e.Button == MouseButtons.Right)
            {
                // The shared menu strip is emptied and refilled on each right click, so its items
                // reflect the current selection.
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();

                if (CanCreateFinding(dgv))
                {
                    if (ApplicationSpace.Workspace.IsReplacingFinding())
                    {
                        if (!ApplicationSpace.Workspace.IsCostObjectFinding()) //can not select main grid cell and replace a cost object finding
                        {
                            ToolStripMenuItem mnuReplaceDataFinding = new ToolStripMenuItem("Replace Data Finding");
                            mnuReplaceDataFinding.Click += new EventHandler(mnuReplaceDataFinding_Click);
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuReplaceDataFinding });
                        }
                    }
                    else
                    {
                        ToolStripMenuItem mnuCreateDataFinding = new ToolStripMenuItem("Create Data Finding");
                        mnuCreateDataFinding.Click += new EventHandler(mnuCreateDataFinding_Click);
                        ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCreateDataFinding });
                    }
                }

                // SameRowColumn fills oneRow and oneColumn through ref; only oneRow gates the
                // export item.
                bool oneRow = false;
                bool oneColumn = false;
                GlobalDefinitions.SameRowColumn(dataGridViewDataTabMainGrid, ref oneRow, ref oneColumn);

                //Row Header Options
                if (m_selectedCellRowIndex >= 0 && oneRow && ApplicationSpace.IsLicensed) //EnableLicense
                {
                    ToolStripMenuItem mnuExportToExcel = new ToolStripMenuItem("Export Current Row to Excel");
                    mnuExportToExcel.Click += new EventHandler(mnuExportToExcel_Click);
                    ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuExportToExcel });
                }

                ToolStripMenuItem mnuCopy = new ToolStripMenuItem("Copy");
                mnuCopy.Click += new EventHandler(mnuCopy_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCopy });

                ToolStripMenuItem mnuCopyWithHeader = new ToolStripMenuItem("Copy With Header");
                mnuCopyWithHeader.Click += new EventHandler(mnuCopyWithHeader_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuCopyWithHeader });

                // The menu pops up at the cursor only when the owner is ApplicationOwner.EvroRix;
                // otherwise the items are built but not shown.
                if (ApplicationSpace.Owner == ApplicationOwner.EvroRix)
                {
                    Point p = dgv.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(dgv, p);
                }
            }
        }

        /// <summary>
        /// Returns true only when licensed, exactly one cell is selected, its column type passes
        /// IsFloatType and its text parses as a double. With two selected cells, cellValue stays ""
        /// and parsing fails, so the result is false; a single double cell holding 12.5 gives true.
        /// </summary>
        private bool CanCreateFinding(KryptonDataGridView kdgv)
        {
            if (kdgv == null || !ApplicationSpace.IsLicensed) //EnableLicense
            {
                return false;
            }

            int selectedCellCount = kdgv.GetCellCount(DataGridViewElementStates.Selected);
            int cellColumnIndex = -1;
            string cellValue = "";
            Type cellValueType = typeof(string);

            if (selectedCellCount == 1) //must be one cell
            {
                cellColumnIndex = kdgv.SelectedCells[0].ColumnIndex;
                cellValueType = kdgv.Columns[cellColumnIndex].ValueType;
                cellValue = kdgv.SelectedCells[0].Value.ToString();
            }
            
            double cellValueDouble = 0;
            bool canConvert = double.TryParse(cellValue, out cellValueDouble);

            // The cellValue != "" test also rules out DBNull cells, whose ToString is empty.
            if (IsFloatType(cellValueType) && cellValue != "" && canConvert && cellValueDouble != double.NaN)
            {
                return true;
            }

            return false;
        }

        private void dataGridViewDataTabMainGrid_RowHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            RowHeaderClicked(e.RowIndex, e.Button);
        }

        /// <summary>
        /// Selects an entire row and publishes its Id as the ribbon's selected row with no selected
        /// column. A right click adds a Copy item, plus Copy With Children when no saved finding is
        /// loaded and a child of the row in the cost-object id tree is present in the table.
        /// </summary>
        private void RowHeaderClicked(int rowIndex, MouseButtons button)
        {
            dataGridViewDataTabMainGrid.ClearSelection();
            dataGridViewDataTabMainGrid.Rows[rowIndex].Selected = true;
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ClearColumnRowSelection();
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = "";
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId = (Guid)(dataGridViewDataTabMainGrid.Rows[rowIndex].Cells["Id"].Value);
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;

            if (button == MouseButtons.Right)
            {
                ApplicationSpace.EvroRixMenuStrip.Items.Clear();

                ToolStripMenuItem mnuRowCopy = new ToolStripMenuItem("Copy");
                mnuRowCopy.Click += new EventHandler(mnuRowCopy_Click);
                ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuRowCopy });

                if (ApplicationSpace.Workspace.FindingContent == null || ApplicationSpace.Workspace.FindingContent.Id == Guid.Empty)
                {
                    //cost object name
                    //all leaf nodes in the tree view has a cost object name, so the nodes order can be mapped to cost object index
                    TreeNode nodeHit = ApplicationSpace.Workspace.Project.GetTreeNode(ApplicationSpace.Workspace.Project.CostObjectIdTree.Nodes[0], ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedRowId.ToString());

                    // Only rows with child nodes in the cost-object tree can offer Copy With
                    // Children.
                    if (nodeHit.Nodes.Count > 0)
                    {
                        bool foundChild = false;

                        foreach (TreeNode node in nodeHit.Nodes)
                        {
                            // Child node text must be a Guid string, or the Guid constructor
                            // throws FormatException.
                            Guid guidToFind = new Guid(node.Text);

                            // Rows.Find searches by primary key, so DataGridDataTable needs one or
                            // the call throws MissingPrimaryKeyException.
                            if (ApplicationSpace.Workspace.DataGridDataTable.Rows.Find(guidToFind) != null)
                            {
                                foundChild = true;
                                break;
                            }
                        }

                        if (foundChild)
                        {
                            ToolStripMenuItem mnuRowCopyWithChildren = new ToolStripMenuItem("Copy With Children");
                            mnuRowCopyWithChildren.Click += new EventHandler(mnuRowCopyWithChildren_Click);
                            ApplicationSpace.EvroRixMenuStrip.Items.AddRange(new ToolStripItem[] { mnuRowCopyWithChildren });
                        }
                    }
                }

                if (ApplicationSpace.Owner == ApplicationOwner.EvroRix)
                {
                    Point p = dataGridViewDataTabMainGrid.PointToClient(Cursor.Position);
                    ApplicationSpace.EvroRixMenuStrip.Show(dataGridViewDataTabMainGrid, p);
                }
            }
        }

        private void mnuRowCopy_Click(object sender, EventArgs e)
        {
            // false copies the row alone; the With Children handler passes true.
            ClipboardEngine.CopyMainDataGridRow(false);
        }

        private void mnuRowCopyWithChildren_Click(object sender, EventArgs e)
        {
            ClipboardEngine.CopyMainDataGridRow(true);
        }

        /// <summary>
        /// A left click sorts and a right click opens the column menu; either way the stored
        /// horizontal offset is reapplied afterwards.
        /// </summary>
        public void dataGridViewDataTabMainGrid_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            DataGridView dgv = sender as DataGridView;

            if (e.Button == MouseButtons.Left)
            {
                ColumnHeaderLeftClick(dgv, e.ColumnIndex);
            }
            else if (e.Button == MouseButtons.Right)
            {
                ColumnHeaderRightClick(dgv, e.ColumnIndex);
            }

            dataGridViewDataTabMainGrid.HorizontalScrollingOffset = m_horizontalScrollPosition;
        }

        /// <summary>
        /// Sorts, then marks the column as selected in the ribbon options and highlights it. The
        /// name comes from the new sorted table at the same index, which works because sorting
        /// keeps column order.
        /// </summary>
        private void ColumnHeaderLeftClick(DataGridView dgv, int columnIndex)
        {
            SortDataGrid(dgv, columnIndex);
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ClearColumnRowSelection();

            if (ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                return;
            }

            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = ApplicationSpace.Workspace.DataGridDataTable.Columns[columnIndex].ColumnName;
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
            HighlightSelectedColumn(dgv);
        }

        /// <summary>
        /// Selects every cell of the ribbon's selected column, scrolls it into view and reapplies
        /// calibration colours. An empty or unknown name gives index -1, and nothing happens.
        /// </summary>
        private void HighlightSelectedColumn(DataGridView dgv)
        {
            if (ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                return;
            }

            int columnIndex = ApplicationSpace.Workspace.DataGridDataTable.Columns.IndexOf(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName);

            if (columnIndex < 0)
            {
                return;
            }

            dgv.ClearSelection();

            for (int index = 0; index < dgv.RowCount; index++)
            {
                dgv[columnIndex, index].Selected = true;
            }

            DisplayHiddenCell(dgv, -1, columnIndex);
            HandleCalibratedColumn();
        }

        /// <summary>
        /// Builds the column header context menu. Remove Sort and Hide Column are always offered.
        /// Licensed users also get Normalize and Select Non-Empty Rows for columns that have a
        /// UnitConversion, plus Calibration Settings when that column is calibrated.
        /// </summary>
        private void ColumnHeaderRightClick(DataGridView dgv, int columnIndex)
        {
            m_selectedCellColumnIndex = columnIndex;
            m_selectedCellRowIndex = -1;
            ApplicationSpace.EvroRixContextMenu.Items.Clear();

            KryptonContextMenuItems kcmItems = new KryptonContextMenuItems();

            KryptonContextMenuItem mnuRemoveSort = new KryptonContextMenuItem("Remove Sort");
            mnuRemoveSort.Click += new EventHandler(mnuRemoveSort_Click);
            kcmItems.Items.Add(mnuRemoveSort);

            KryptonContextMenuItem mnuHideColumn = new KryptonContextMenuItem("Hide Column");
            mnuHideColumn.Click += new EventHandler(mnuHideColumn_Click);
            kcmItems.Items.Add(mnuHideColumn);

            if (ApplicationSpace.IsLicensed)
            {
                string colName = dataGridViewDataTabMainGrid.Columns[columnIndex].Name;
                UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(colName);

                if (unitConversion != null)
                {
                    KryptonContextMenuItem mnuNormalize = new KryptonContextMenuItem("Normalize");
                    mnuNormalize.Click += new EventHandler(mnuNormalize_Click);
                    kcmItems.Items.Add(mnuNormalize);

                    KryptonContextMenuItem mnuSelectNonEmptyValues = new KryptonContextMenuItem("Select Non-Empty Rows");
                    mnuSelectNonEmptyValues.Click += new EventHandler(mnuSelectNonEmptyValues_Click);
                    kcmItems.Items.Add(mnuSelectNonEmptyValues);

                    if (unitConversion.CalibColumnInfo.Calibrated)
                    {
                        KryptonContextMenuItem mnuCalibrationSettings = new KryptonContextMenuItem("Calibration Settings");
                        mnuCalibrationSettings.Click += new EventHandler(mnuCalibrateSettings_Click);
                        m_selectedCellColumnIndex = columnIndex;
                        kcmItems.Items.Add(mnuCalibrationSettings);
                    }
                }
            }

            // Records the table's column name at the same index for mnuHideColumn_Click, relying
            // on grid and table column order matching.
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ColumnToChangeVisibility = ApplicationSpace.Workspace.DataGridDataTable.Columns[columnIndex].ColumnName;
            ApplicationSpace.EvroRixContextMenu.Items.Add(kcmItems);
            ApplicationSpace.EvroRixContextMenu.Show(dgv);
        }

        /// <summary>
        /// Builds the header tooltip from the column's UnitConversion. The unit line is omitted for
        /// Number columns or an empty unit. Country and base year appear only for currency types,
        /// and an EconomicBaseYear of DateTime.MinValue means none is shown. With no
        /// UnitConversion, only the Name line is returned.
        /// </summary>
        private string GetColumnToolTip(int columnIndex)
        {
            string columnName = this.dataGridViewDataTabMainGrid.Columns[columnIndex].HeaderCell.FormattedValue.ToString();
            string text = "Name: " + columnName;

            UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(columnName);

            if (unitConversion != null)
            {
                text += Environment.NewLine + "Data Type: " + unitConversion.ValueTypeShortName;

                if (unitConversion.Unit != "" && unitConversion.ValueTypeShortName != "Number")
                {
                    text += Environment.NewLine + "Unit: " + unitConversion.Unit;
                }
                
                //Only currency has a country
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(unitConversion.ValueTypeShortName))
                {
                    if (unitConversion.CountryCode != "")
                    {
                        text += Environment.NewLine + "Country: " + unitConversion.CountryCode;
                    }

                    if (unitConversion.EconomicBaseYear != DateTime.MinValue)
                    {
                        // Only the Year part of the economic base year is shown.
                        text += Environment.NewLine + "EBY: " + unitConversion.EconomicBaseYear.Year.ToString();
                    }
                }

                text += Environment.NewLine + "Kind: " + unitConversion.Kind.ToString();
            }

            return text;
        }

        /// <summary>
        /// Undoes the current sort. It restores a copy of UnsortedDataGridTable if a snapshot
        /// exists, rebinds, renumbers rows, restores the horizontal offset and reselects the
        /// formerly sorted column. With no sort entry, nothing happens.
        /// </summary>
        private void RemoveSort()
        {
            int columnIndex = -1;

            if (m_sortColumns.Count > 0)
            {
                // The sort map holds at most one entry, so its first key is the sorted column.
                columnIndex = m_sortColumns.Keys.First();
                dataGridViewDataTabMainGrid.Columns[columnIndex].SortMode = DataGridViewColumnSortMode.NotSortable;

                if (ApplicationSpace.Workspace.UnsortedDataGridTable != null)
                {
                    ApplicationSpace.Workspace.DataGridDataTable = ApplicationSpace.Workspace.UnsortedDataGridTable.Copy();
                }

                SetDataSource(dataGridViewDataTabMainGrid, ApplicationSpace.Workspace.DataGridDataTable);
                ApplicationSpace.Workspace.DataGridDataTable.DefaultView.Sort = string.Empty; //not useful
                m_sortColumns.Clear();
                SetRowNumber(dataGridViewDataTabMainGrid);
                dataGridViewDataTabMainGrid.HorizontalScrollingOffset = m_horizontalScrollPosition;
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ClearColumnRowSelection();

                if (ApplicationSpace.Workspace.DataGridDataTable == null)
                {
                    return;
                }

                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = ApplicationSpace.Workspace.DataGridDataTable.Columns[columnIndex].ColumnName;
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
                HighlightSelectedColumn(dataGridViewDataTabMainGrid);
            }
        }

        /// <summary>
        /// Returns the calibration description for a cell, looked up by the row's Id string in the
        /// column's DataCalibrationStatusDesc. It returns "" when the column has no calibration
        /// data or the row has no entry.
        /// </summary>
        public string GetCalibratedCellToolTip(int rowIndex, string colName)
        {
            if (!ApplicationSpace.CalibrateFindingsForm.ColumnContainsCalibrationData(colName))
            {
                return "";
            }

            FindingCalibrationContent fcContent = ApplicationSpace.CalibrateFindingsForm.CalibrationContent(colName);

            if (fcContent != null)
            {
                Dictionary<string, string> calibratedCellDescDict = fcContent.DataCalibrationStatusDesc;
                string id = dataGridViewDataTabMainGrid.Rows[rowIndex].Cells["Id"].Value.ToString();

                if (calibratedCellDescDict.ContainsKey(id))
                {
                    return calibratedCellDescDict[id];
                }
            }

            return "";
        }

        /// <summary>
        /// On hover, a column header gets a tooltip describing the column. A data cell tints its
        /// row and column light grey and, if calibrated, shows its description as a tooltip. Each
        /// tooltip is a new ToolTip instance that replaces m_tip.
        /// </summary>
        public void dataGridViewDataTabMainGrid_CellMouseEnter(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView dgv = sender as DataGridView;

            if (e.RowIndex == -1 && e.ColumnIndex != -1)
            {
                m_tip = new ToolTip();
                m_tip.SetToolTip(dgv, GetColumnToolTip(e.ColumnIndex));
                return;
            }

            // Uses the same greater-than-zero tests as CellMouseLeave, so every tint has a
            // matching reset.
            if (e.RowIndex > 0)
            {
                dgv.Rows[e.RowIndex].DefaultCellStyle.BackColor = Color.LightGray;
            }

            if (e.ColumnIndex > 0)
            {
                dgv.Columns[e.ColumnIndex].DefaultCellStyle.BackColor = Color.LightGray;
            }

            if (e.RowIndex != -1 && e.ColumnIndex != -1)
            {
                string colName = ApplicationSpace.Workspace.DataGridDataTable.Columns[e.ColumnIndex].ColumnName;
                string text = GetCalibratedCellToolTip(e.RowIndex, colName);

                if (text != "")
                {
                    m_tip = new ToolTip();
                    m_tip.SetToolTip(dgv, text);
                }
            }
        }

        /// <summary>
        /// Resets the row and column tint to Color.Empty so the default style shows again, disposes
        /// the tooltip and repaints calibration colours.
        /// </summary>
        private void dataGridViewDataTabMainGrid_CellMouseLeave(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView dgv = sender as DataGridView;

            if (e.RowIndex > 0)
            {
                dgv.Rows[e.RowIndex].DefaultCellStyle.BackColor = Color.Empty;
            }

            if (e.ColumnIndex > 0)
            {
                dgv.Columns[e.ColumnIndex].DefaultCellStyle.BackColor = Color.Empty;
            }

            if (m_tip != null)
            {
                m_tip.Dispose();
                m_tip = null;
            }

            HandleCalibratedColumn();
        }

        /// <summary>
        /// Only the horizontal scroll position is remembered.
        /// </summary>
        private void dataGridViewDataTabMainGrid_Scroll(object sender, ScrollEventArgs e)
        {
            if (e.ScrollOrientation == ScrollOrientation.HorizontalScroll)
            {
                m_horizontalScrollPosition = e.NewValue;
            }
        }

        /// <summary>
        /// Records Shift for selection and passes the grid to CtrlCPressed for copy handling.
        /// </summary>
        private void dataGridViewDataTabMainGrid_KeyDown(object sender, KeyEventArgs e)
        {
            m_shift = e.Shift;
            GlobalDefinitions.CtrlCPressed(sender as KryptonDataGridView);
        }

        /// <summary>
        /// Entering the grid re-checks whether a finding can be created; Leave disables the
        /// ribbon's create finding button after checking Workspace for null.
        /// </summary>
        private void dataGridViewDataTabMainGrid_Enter(object sender, EventArgs e)
        {
            KryptonDataGridView dgv = sender as KryptonDataGridView;
            EnableCreateFindingIfPossible(dgv);
        }

        private void dataGridViewDataTabMainGrid_Leave(object sender, EventArgs e)
        {
            if (ApplicationSpace.Workspace != null)
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonEnabled = false;
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions;
            }
        }

        private void EnableCreateFindingIfPossible(KryptonDataGridView kdgv)
        {
            bool canCreate = CanCreateFinding(kdgv);
            ApplicationSpace.Workspace.EnableDisableCreateFindingButton(canCreate);
        }

        /// <summary>
        /// Every rebind goes through here: SetLargeDataSourceToDataTable binds the table, the
        /// selection is cleared, and the ribbon's PreviousSelectedColumnName is reset to empty.
        /// </summary>
        private void SetDataSource(System.Windows.Forms.DataGridView dgv, System.Data.DataTable dt)
        {
            GlobalDefinitions.SetLargeDataSourceToDataTable(dgv, dt);
            dgv.ClearSelection();
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.PreviousSelectedColumnName = "";
        }

        /// <summary>
        /// Custom comparison for the grid's SortCompare event, chosen by the first value's runtime
        /// type. Nulls become NaN, DateTime.MinValue or empty text so they compare lowest;
        /// double.CompareTo ranks NaN below every number, so in ascending order empty numeric cells
        /// come first.
        /// </summary>
        private void dataGridViewDataTabMainGrid_SortCompare(object sender, DataGridViewSortCompareEventArgs e)
        {
            bool isNull1 = false, isNull2 = false;

            if ((e.CellValue1 == null) || (e.CellValue1 == DBNull.Value))
            {
                isNull1 = true;
            }

            if ((e.CellValue2 == null) || (e.CellValue2 == DBNull.Value))
            {
                isNull2 = true;
            }

            if (e.CellValue1.GetType() == typeof(double))
            {
                double x = isNull1 ? double.NaN : Convert.ToDouble(e.CellValue1);
                double y = isNull2 ? double.NaN : Convert.ToDouble(e.CellValue2);
                e.SortResult = x.CompareTo(y);
            }
            else if (e.CellValue1.GetType() == typeof(DateTime))
            {
                DateTime x = isNull1 ? DateTime.MinValue : Convert.ToDateTime(e.CellValue1);
                DateTime y = isNull2 ? DateTime.MinValue : Convert.ToDateTime(e.CellValue2);
                e.SortResult = x.CompareTo(y);
            }
            else
            {
                string x = isNull1 ? string.Empty : e.CellValue1.ToString();
                string y = isNull2 ? string.Empty : e.CellValue2.ToString();
                e.SortResult = x.CompareTo(y);
            }

            e.Handled = true;
        }

        /// <summary>
        /// Returns the numeric columns of Kind Input that are not calibrated, building the list
        /// only while the cache is empty; if none qualify, the list is rebuilt on each call. The
        /// same list instance is returned, so callers share it.
        /// </summary>
        public List<string> GetInputListForCalibration()
        {
            if (m_inputsForCalibration.Count > 0)
            {
                return m_inputsForCalibration;
            }

            foreach (string colName in ApplicationSpace.Workspace.Project.NumericColumnList)
            {
                UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(colName);

                //must be input and not calibrated
                if (unitConversion != null && !unitConversion.CalibColumnInfo.Calibrated && unitConversion.Kind == GlobalDefinitions.Kind.Input)
                {
                    m_inputsForCalibration.Add(colName);
                }
            }

            return m_inputsForCalibration;
        }

        /// <summary>
        /// Same caching as the input list, but takes every numeric column of Kind Metric,
        /// calibrated or not.
        /// </summary>
        public List<string> GetMetricsListForCalibration()
        {
            if (m_metricsForCalibration.Count > 0)
            {
                return m_metricsForCalibration;
            }

            foreach (string colName in ApplicationSpace.Workspace.Project.NumericColumnList)
            {
                UnitConversion unitConversion = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(colName);

                //calibrated or not, must be metric
                if (unitConversion != null && unitConversion.Kind == GlobalDefinitions.Kind.Metric)
                {
                    m_metricsForCalibration.Add(colName);
                }
            }

            return m_metricsForCalibration;
        }

        /// <summary>
        /// Clears the Shift flag when the key is released.
        /// </summary>
        private void DataGridViewDataTabMainGrid_KeyUp(object sender, KeyEventArgs e)
        {
            m_shift = e.Shift;
        }

        /// <summary>
        /// Compares DataRows over the columns in SortColumns, stopping at the first column that
        /// differs and flipping the sign for Descending. DBNull counts as smaller than any value,
        /// so empty cells lead an ascending sort and trail a descending one.
        /// </summary>
        private class RowComparer : IComparer<DataRow>
        {
            public Dictionary<int, SortOrder> SortColumns { get; set; }

            public int Compare(DataRow x, DataRow y)
            {
                int result = 0;

                foreach (int sortColumn in SortColumns.Keys)
                {
                    int compare = 0;

                    if (x.ItemArray[sortColumn] == DBNull.Value && y.ItemArray[sortColumn] == DBNull.Value)
                    {
                        compare = 0;
                    }
                    else if (x.ItemArray[sortColumn] == DBNull.Value)
                    {
                        compare = -1;
                    }
                    else if (y.ItemArray[sortColumn] == DBNull.Value)
                    {
                        compare = 1;
                    }
                    else
                    {
                        // Values are compared through their text: as numbers if both parse as
                        // doubles, else as dates if both parse as dates, else as strings. So "10"
                        // and "9" compare as 10 > 9, where a string comparison would put "10"
                        // first.
                        string valueX = x.ItemArray[sortColumn].ToString();
                        string valueY = y.ItemArray[sortColumn].ToString();

                        double dd;
                        bool isNumberX = double.TryParse(valueX, out dd);
                        bool isNumberY = double.TryParse(valueY, out dd);

                        DateTime dt;
                        bool isDateX = DateTime.TryParse(valueX, out dt);
                        bool isDateY = DateTime.TryParse(valueY, out dt);

                        if (isNumberX && isNumberY)
                        {
                            double xx = Convert.ToDouble(valueX);
                            double yy = Convert.ToDouble(valueY);
                            compare = xx.CompareTo(yy);
                        }
                        else if (isDateX && isDateY)
                        {
                            DateTime xx = Convert.ToDateTime(valueX);
                            DateTime yy = Convert.ToDateTime(valueY);
                            compare = xx.CompareTo(yy);
                        }
                        else
                        {
                            compare = valueX.CompareTo(valueY);
                        }
                    }

                    if (compare != 0)
                    {
                        // With compare -1 on a Descending column, the result becomes 1 and x moves
                        // after y.
                        result = SortColumns[sortColumn] == SortOrder.Ascending ? compare : -compare;
                        break;
                    }
                }

                return result;
            }
        }


        #region Component Designer generated code


        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // When disposing, releases the component container, then lets the base control release
            // itself and its child controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.kryptonLabelNoDataAvailable = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.dataGridViewDataTabMainGrid = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewDataTabMainGrid)).BeginInit();
            this.SuspendLayout();
            // 
            // kryptonLabelNoDataAvailable
            // 
            this.kryptonLabelNoDataAvailable.Location = new System.Drawing.Point(13, 14);
            this.kryptonLabelNoDataAvailable.Name = "kryptonLabelNoDataAvailable";
            this.kryptonLabelNoDataAvailable.Size = new System.Drawing.Size(108, 20);
            this.kryptonLabelNoDataAvailable.TabIndex = 1;
            this.kryptonLabelNoDataAvailable.Values.Text = "No data available.";
            // 
            // dataGridViewDataTabMainGrid
            // 
            this.dataGridViewDataTabMainGrid.AllowUserToAddRows = false;
            this.dataGridViewDataTabMainGrid.AllowUserToDeleteRows = false;
            this.dataGridViewDataTabMainGrid.AllowUserToOrderColumns = true;
            this.dataGridViewDataTabMainGrid.AllowUserToResizeRows = false;
            this.dataGridViewDataTabMainGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedHeaders;
            this.dataGridViewDataTabMainGrid.ColumnHeadersHeight = 30;
            this.dataGridViewDataTabMainGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGridViewDataTabMainGrid.Location = new System.Drawing.Point(0, 0);
            this.dataGridViewDataTabMainGrid.Name = "dataGridViewDataTabMainGrid";
            this.dataGridViewDataTabMainGrid.ReadOnly = true;
            this.dataGridViewDataTabMainGrid.ShowCellToolTips = false;
            this.dataGridViewDataTabMainGrid.Size = new System.Drawing.Size(666, 415);
            this.dataGridViewDataTabMainGrid.TabIndex = 0;
            this.dataGridViewDataTabMainGrid.TabStop = false;
            this.dataGridViewDataTabMainGrid.CellMouseDown += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dataGridViewDataTabMainGrid_CellMouseDown);
            this.dataGridViewDataTabMainGrid.CellMouseEnter += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridViewDataTabMainGrid_CellMouseEnter);
            this.dataGridViewDataTabMainGrid.CellMouseLeave += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridViewDataTabMainGrid_CellMouseLeave);
            this.dataGridViewDataTabMainGrid.CellMouseUp += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dataGridViewDataTabMainGrid_CellMouseUp);
            this.dataGridViewDataTabMainGrid.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dataGridViewDataTabMainGrid_ColumnHeaderMouseClick);
            this.dataGridViewDataTabMainGrid.RowHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.dataGridViewDataTabMainGrid_RowHeaderMouseClick);
            this.dataGridViewDataTabMainGrid.Scroll += new System.Windows.Forms.ScrollEventHandler(this.dataGridViewDataTabMainGrid_Scroll);
            this.dataGridViewDataTabMainGrid.SortCompare += new System.Windows.Forms.DataGridViewSortCompareEventHandler(this.dataGridViewDataTabMainGrid_SortCompare);
            this.dataGridViewDataTabMainGrid.Enter += new System.EventHandler(this.dataGridViewDataTabMainGrid_Enter);
            this.dataGridViewDataTabMainGrid.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dataGridViewDataTabMainGrid_KeyDown);
            this.dataGridViewDataTabMainGrid.KeyUp += new System.Windows.Forms.KeyEventHandler(this.DataGridViewDataTabMainGrid_KeyUp);
            this.dataGridViewDataTabMainGrid.Leave += new System.EventHandler(this.dataGridViewDataTabMainGrid_Leave);
            // 
            // MainDataGridUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.kryptonLabelNoDataAvailable);
            this.Controls.Add(this.dataGridViewDataTabMainGrid);
            this.Name = "MainDataGridUserControl";
            this.Size = new System.Drawing.Size(666, 415);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewDataTabMainGrid)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        #endregion
    }
}
