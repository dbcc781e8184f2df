/*
 * Builds a dialog in which the user picks, for each cost object under each mapping item, a CER
 * input and the X and Y axis items in a SpreadsheetGear workbook view. The constructor first
 * writes two hidden, protected reference sheets from the CER info table and keeps their
 * validation-list sources in two dictionaries. It then fills the visible sheet with mapping rows
 * and their cost-object child rows, attaching dropdown validation and an outline. Changing a cell
 * in the input column rewrites the matching row of the hidden validation sheet, guarded by a
 * re-entry flag. OK copies the sheet's choices back into the selection objects held by the user
 * configuration, and every workbook access is wrapped in GetLock and ReleaseLock.
 */
using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using SpreadsheetGear.Windows.Controls;
using TrueBOE.Model;
using TrueBOE.Properties;

namespace TrueBOE.Views
{
    /// <summary>
    /// WBSItemCERSelectionsView.xaml
    /// </summary>
    public partial class WBSItemCERSelectionsView
    {
        /// <summary>
        /// Supplies the CER data set, the mapping report source and the user configuration whose
        /// selection lists this view reads and updates.
        /// </summary>
        private ReportEngine _reportEngine;
        /// <summary>
        /// Lookup of dropdown list sources for the input column, keyed first by item group and then
        /// by the key GetNameKey builds from that group and a cost object ID; stays null when the
        /// CER data set has no tables.
        /// </summary>
        private Dictionary<string, Dictionary<string, string>> _cerInputDict;
        /// <summary>
        /// Same shape as _cerInputDict but built from the validation sheet, giving the X axis and Y
        /// axis list sources per cost object.
        /// </summary>
        private Dictionary<string, Dictionary<string, string>> _cerDict;
        /// <summary>
        /// Set only at the end of the constructor, so the RangeChanged handler ignores the cell
        /// writes made while the sheets are being filled.
        /// </summary>
        private bool _isDataFilled;
        /// <summary>
        /// True while RangeChanged writes cells itself, so the changes those writes raise do not
        /// run its logic again.
        /// </summary>
        private bool _updatingValues;
        /// <summary>
        /// Column positions in the selection sheet; they stay -1 until FillGroupAndOutline finds
        /// the matching header, and OK_Click reads cells through them.
        /// </summary>
        private int _mappingItemIdColIndex = -1;
        private int _costObjectIdColIndex = -1;
        private int _costObjectNameColIndex = -1;
        private int _inputNameColIndex = -1;
        private int _xAxisNameColIndex = -1;
        private int _yAxisNameColIndex = -1;

        /// <summary>
        /// Order matters here: both reference sheets and their dictionaries must exist before
        /// FillGroupAndOutline attaches validation lists looked up in them.
        /// </summary>
        public WBSItemCERSelectionsView(ReportEngine reportEngine)
        {
            InitializeComponent();
            _reportEngine = reportEngine;

            // With no context menu and no edit commands, the sheet cannot be altered through menus
            // or clipboard commands.
            wbViewCERForCosSelection.ContextMenu = null;
            wbViewCERForCosSelection.AllowEditCommands = false;

            _cerInputDict = null;
            _cerDict = null;

            AddCERInfoReferenceWorksheet(_reportEngine.ReportDataSource.CERDataSet);
            AddCERValidationWorksheet();
            FillCERSelectionForMappedCostObjects();

            _isDataFilled = true;
        }

        #region Private Methods

        private void AddCERInfoReferenceWorksheet(DataSet cerDataSet)
        {
            // With no CER tables no sheet is created and _cerInputDict stays null.
            if (cerDataSet == null || cerDataSet.Tables.Count == 0)
            {
                return;
            }

            var cerInfoTable = cerDataSet.Tables[NameDefinition.CERInfoForCostObjectsTableName];
            // The workbook view must be locked while its workbook is changed; the finally block
            // releases the lock even if adding the sheet throws.
            wbViewCERForCosSelection.GetLock();
            try
            {
                var worksheet = wbViewCERForCosSelection.ActiveWorkbook.Worksheets.Add();
                worksheet.Name = NameDefinition.WorksheetCERInfoRef;
                
                // The helper writes the CER info rows to the sheet and returns the list sources
                // keyed by group and cost object, which FillGroupAndOutline uses for the input
                // column.
                _cerInputDict = CommonUtilities.Worksheet.AddCERInfoReference(worksheet, cerInfoTable, NameDefinition.CostObjectID);
                // Hidden and protected so the user neither sees nor edits the reference data.
                worksheet.Visible = SheetVisibility.Hidden;
                worksheet.ProtectContents = true;
            }
            finally
            {
                wbViewCERForCosSelection.ReleaseLock();
            }
        }

        private void AddCERValidationWorksheet()
        {
            var cerDataSet = _reportEngine.ReportDataSource.CERDataSet;
            if (cerDataSet == null || cerDataSet.Tables.Count == 0)
            {
                return;
            }

            var cerInfoTable = _reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectsTableName];
            // Clone copies only the columns, giving an empty table with the same schema that
            // collects the rows kept for validation.
            var cerInfoSelected = cerInfoTable.Clone();
            // The kept input is taken from the selection list that the WBSActRes option selects.
            var cerSelections = GetCERSelectionForCostObjects(_reportEngine.ReportConfiguration.UserConfiguration.Options.WBSActRes);
            // With no selections nothing is written and _cerDict stays null.
            if (cerSelections == null || cerSelections.Count == 0)
            {
                return;
            }
            // Each CER info row is kept or dropped: an input row is kept only when it is the input
            // currently chosen for its cost object, and rows of other groups are kept except
            // resource rows when WBSActRes is on.
            foreach (DataRow row in cerInfoTable.Rows)
            {
                var itemGroupUid = row[NameDefinition.ItemGroupShortName].ToString();
                if (itemGroupUid == NameDefinition.Inputs)
                {
                    var costObjectId = row[NameDefinition.CostObjectID].ToString();
                    var itemName = row[NameDefinition.ItemName].ToString();
                    var cerSelection = cerSelections.FirstOrDefault(x => x.CostObjectId == costObjectId);
                    // Every cost object that has input rows must have a selection; otherwise
                    // building the dialog stops with this exception.
                    if (cerSelection == null)
                    {
                        throw new Exception(NameDefinition.ErrorCantFindCERSelection + ": " + costObjectId);
                    }
                    if (itemName == cerSelection.InputName)
                    {
                        cerInfoSelected.ImportRow(row);
                    }
                }
                else
                {
                    if (_reportEngine.ReportConfiguration.UserConfiguration.Options.WBSActRes
                        && itemGroupUid == NameDefinition.Resources)
                    {
                        continue;
                    }
                    cerInfoSelected.ImportRow(row);
                }
            }

            wbViewCERForCosSelection.GetLock();
            try
            {
                var worksheet = wbViewCERForCosSelection.ActiveWorkbook.Worksheets.Add();
                worksheet.Name = NameDefinition.WorksheetCERValidationRef;
                // _cerDict receives the X and Y axis list sources per cost object, built only from
                // the kept rows.
                _cerDict = CommonUtilities.Worksheet.AddCERValidationReference(worksheet, cerInfoSelected, NameDefinition.CostObjectID);
                worksheet.Visible = SheetVisibility.Hidden;
                worksheet.ProtectContents = true;
            }
            finally
            {
                wbViewCERForCosSelection.ReleaseLock();
            }
        }

        private void FillCERSelectionForMappedCostObjects()
        {
            // The mapping report supplies the parent rows; Clone keeps its columns, and five
            // string columns are appended for the cost-object child rows.
            var mappingReportTable = DataEngine.GetMappingReportTable(false, _reportEngine.ReportDataSource, _reportEngine.ReportConfiguration);
            var cerSelectionTable = mappingReportTable.Clone();
            cerSelectionTable.Columns.Add(NameDefinition.CostObjectID, typeof(string));
            cerSelectionTable.Columns.Add(NameDefinition.CostObjectName, typeof(string));
            cerSelectionTable.Columns.Add(NameDefinition.InputName, typeof(string));
            cerSelectionTable.Columns.Add(NameDefinition.XAxisItemName, typeof(string));
            cerSelectionTable.Columns.Add(NameDefinition.YAxisItemName, typeof(string));

            // Labor and cost column names carry their unit, the cost one the configured currency
            // symbol, and must match the mapping report's column names because rows are indexed by
            // them below.
            var fieldNameLabor = NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours);
            var fieldNameCost = NameDefinition.GetItemWithUnit(NameDefinition.Cost, _reportEngine.ReportConfiguration.CurrencySymbol);

            var cerSelections = GetCERSelectionForCostObjects(_reportEngine.ReportConfiguration.UserConfiguration.Options.WBSActRes);
            // Without a selection list for the current mapping, FillGroupAndOutline is never
            // called and the selection sheet stays unfilled.
            if (cerSelections == null)
            {
                return;
            }
            foreach (DataRow row in mappingReportTable.Rows)
            {
                // Each mapping item gets a parent row carrying its ID, name, labor and cost; its
                // cost-object columns stay empty, which later marks it as a parent row.
                var selectRow = cerSelectionTable.NewRow();
                selectRow[NameDefinition.MappingItemID] = row[NameDefinition.MappingItemID];
                selectRow[NameDefinition.MappingItemName] = row[NameDefinition.MappingItemName];
                selectRow[fieldNameLabor] = row[fieldNameLabor];
                selectRow[fieldNameCost] = row[fieldNameCost];

                cerSelectionTable.Rows.Add(selectRow);

                // Child rows follow their parent, one per selection with the same mapping item ID,
                // numbered from .1; for mapping item 3.2 with two cost objects the children become
                // 3.2.1 and 3.2.2, which the grouping pass nests under 3.2 by prefix.
                var rows = cerSelections.Where(r => r.MappingItemId == row[NameDefinition.MappingItemID].ToString());
                if (rows != null)
                {
                    int i = 1;
                    foreach (var cerSelection in rows)
                    {
                        var selectRow1 = cerSelectionTable.NewRow();
                        selectRow1[NameDefinition.MappingItemID] = cerSelection.MappingItemId + string.Format(".{0}", i);
                        selectRow1[NameDefinition.CostObjectID] = cerSelection.CostObjectId;
                        selectRow1[NameDefinition.CostObjectName] = cerSelection.CostObjectName;
                        selectRow1[NameDefinition.InputName] = cerSelection.InputName;
                        // Axis cells show the combined group-and-item name, which OK_Click later
                        // splits back with SplitItemFullName.
                        selectRow1[NameDefinition.XAxisItemName] = CommonUtilities.GetItemFullName(cerSelection.XAxisItemGroupName, cerSelection.XAxisItemName);
                        selectRow1[NameDefinition.YAxisItemName] = CommonUtilities.GetItemFullName(cerSelection.YAxisItemGroupName, cerSelection.YAxisItemName);

                        cerSelectionTable.Rows.Add(selectRow1);
                        i++;
                    }
                }
            }

            FillGroupAndOutline(cerSelectionTable);
        }

        /// <summary>
        /// Returns null when the user configuration has no entry for the selected mapping name.
        /// OK_Click writes the user's choices into the objects this returns. wbsActRes picks the
        /// Jalvelin list.
        /// </summary>
        private List<CERSelectionForCostObject> GetCERSelectionForCostObjects(bool wbsActRes)
        {
            List<CERSelectionForCostObject> cerSelections = null;
            if (wbsActRes)
            {
                var cerSelection =
                    _reportEngine.ReportConfiguration.UserConfiguration.WBSCERSelectionJalvelinForCostObjects
                        .FirstOrDefault(x => x.MappingName == _reportEngine.ReportConfiguration.SelectMappingName);
                if (cerSelection == null)
                {
                    return null;
                }
                cerSelections = cerSelection.CERSelectionJalvelinForCostObjects;
            }
            else
            {
                var cerSelection =
                    _reportEngine.ReportConfiguration.UserConfiguration.WBSCERSelectionForCostObjects
                        .FirstOrDefault(x => x.MappingName == _reportEngine.ReportConfiguration.SelectMappingName);
                if (cerSelection == null)
                {
                    return null;
                }
                cerSelections = cerSelection.CERSelectionForCostObjects;
            }
            return cerSelections;
        }

        /// <summary>
        /// Writes the selection table to the first worksheet with a header row, attaches list
        /// validation to the input and axis cells of child rows, and outlines each parent with its
        /// children; any exception is shown in a message box instead of propagating.
        /// </summary>
        private void FillGroupAndOutline(DataTable cerSelectionTable)
        {
            if (cerSelectionTable == null)
            {
                return;
            }

            wbViewCERForCosSelection.GetLock();
            try
            {
                var worksheetIndex = 0;
                // The first worksheet becomes the visible selection sheet; its name is what
                // RangeChanged checks before acting.
                wbViewCERForCosSelection.ActiveWorkbook.Worksheets[worksheetIndex].Select();
                var worksheet = wbViewCERForCosSelection.ActiveWorksheet;
                worksheet.Name = NameDefinition.WorksheetCERSelection;

                var cells = worksheet.Cells;
                // SummaryRow.Above makes each outline group collapse under the parent row written
                // above its children.
                cells.ClearOutline();
                worksheet.Outline.SummaryRow = SummaryRow.Above;

                // Row 0 holds the column names, so table row n lands on sheet row n+1; the loop
                // also records which column each cost-object field ended up in.
                for (var col = 0; col < cerSelectionTable.Columns.Count; col++)
                {
                    cells[0, col].Value = cerSelectionTable.Columns[col].ColumnName;
                    cells[0, col].Font.Bold = true;
                    if (cerSelectionTable.Columns[col].ColumnName == NameDefinition.MappingItemID)
                    {
                        _mappingItemIdColIndex = col;
                    }
                    else if (cerSelectionTable.Columns[col].ColumnName == NameDefinition.CostObjectID)
                    {
                        _costObjectIdColIndex = col;
                    }
                    else if (cerSelectionTable.Columns[col].ColumnName == NameDefinition.CostObjectName)
                    {
                        _costObjectNameColIndex = col;
                    }
                    else if (cerSelectionTable.Columns[col].ColumnName == NameDefinition.InputName)
                    {
                        _inputNameColIndex = col;
                    }
                    else if (cerSelectionTable.Columns[col].ColumnName == NameDefinition.XAxisItemName)
                    {
                        _xAxisNameColIndex = col;
                    }
                    else if (cerSelectionTable.Columns[col].ColumnName == NameDefinition.YAxisItemName)
                    {
                        _yAxisNameColIndex = col;
                    }
                }
                // Column 0 of the data rows is set to text format so dotted IDs such as 1.10 stay
                // as typed rather than being read as numbers, which the prefix matching below
                // relies on.
                CommonUtilities.Worksheet.SetRangeFormat(worksheet, 1, 0, cerSelectionTable.Rows.Count, 0, Global.TextFormat);

                for (var row = 0; row < cerSelectionTable.Rows.Count; row++)
                {
                    // Parent rows hold DBNull in the cost object column, whose ToString is empty,
                    // so they get their values but no validation.
                    var costObjectId = cerSelectionTable.Rows[row][_costObjectIdColIndex].ToString();
                    for (int col = 0; col < cerSelectionTable.Columns.Count; col++)
                    {
                        var cell = cells[row + 1, col];
                        cell.Value = cerSelectionTable.Rows[row][col];

                        if (costObjectId.Length == 0)
                        {
                            continue;
                        }

                        if (col == _inputNameColIndex)
                        {
                            var key = CommonUtilities.GetNameKey(NameDefinition.Inputs, costObjectId);
                            // Validation is added only where a list source exists for that cost
                            // object; ValidationAlertStyle.Stop rejects entries that are not in
                            // the list.
                            if (_cerInputDict[NameDefinition.Inputs].ContainsKey(key))
                            {
                                cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Between, _cerInputDict[NameDefinition.Inputs][key], null);
                            }
                        }
                        else if (col == _xAxisNameColIndex)
                        {
                            var key = CommonUtilities.GetNameKey(NameDefinition.XAxis, costObjectId);
                            if (_cerDict[NameDefinition.XAxis].ContainsKey(key))
                            {
                                cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Between, _cerDict[NameDefinition.XAxis][key], null);
                            }
                        }
                        else if (col == _yAxisNameColIndex)
                        {
                            var key = CommonUtilities.GetNameKey(NameDefinition.YAxis, costObjectId);
                            if (_cerDict[NameDefinition.YAxis].ContainsKey(key))
                            {
                                cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Between, _cerDict[NameDefinition.YAxis][key], null);
                            }
                        }                       
                    }
                }

                CommonUtilities.Worksheet.FormatWorksheet(worksheet, false, true, false, true);

                // Each row's column-0 text serves as a prefix and the following rows are scanned
                // while they start with it; with 1, 1.1, 1.1.1, 1.2 on rows 1 to 4, row 1 groups
                // rows 2 to 4 and row 2 groups row 3, giving nested outline levels.
                for (int i = 1; i < worksheet.UsedRange.RowCount; i++)
                {
                    var r = cells[i, 0].Text;
                    var r1 = i;
                    for (int k = i + 1; k < worksheet.UsedRange.RowCount; k++)
                    {
                        if (!cells[k, 0].Text.StartsWith(r))
                        {
                            break;
                        }
                        r1 = k;
                    }
                    if (r1 > i)
                    {
                        // Only the rows after the prefix row are grouped, leaving the prefix row
                        // visible as the summary above them.
                        cells[i + 1, 0, r1, worksheet.UsedRange.ColumnCount - 1].EntireRow.Group();
                    }
                }

                //clear the mapping item id on cost object rows after grouping
                for (int i = 1; i < worksheet.UsedRange.RowCount; i++)
                {
                    // Clearing has to wait until now because grouping matched child IDs by prefix;
                    // afterwards a child row is tied to its parent only through the outline and
                    // the row order.
                    if (cells[i, _costObjectIdColIndex].Value != null && cells[i, _costObjectIdColIndex].Value.ToString().Length > 0)
                    {
                        cells[i, _mappingItemIdColIndex].ClearContents();
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures while filling are reported and the constructor continues, so the dialog
                // can open with the sheet only partly filled.
                System.Windows.MessageBox.Show(ex.Message);
            }
            finally
            {
                wbViewCERForCosSelection.ReleaseLock();
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Walks the selection sheet top to bottom, remembering the last parent row's mapping item
        /// ID, and writes each child row's input and axis choices, plus short names looked up in
        /// the CER info table, into the selection object for that mapping item and cost object.
        /// </summary>
        private void OK_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            wbViewCERForCosSelection.GetLock();
            try
            {
                var worksheet = wbViewCERForCosSelection.ActiveWorksheet;

                var cerSelections = GetCERSelectionForCostObjects(_reportEngine.ReportConfiguration.UserConfiguration.Options.WBSActRes);
                // With no selection list the handler returns without setting DialogResult, so the
                // dialog stays open; the finally block still releases the lock.
                if (cerSelections == null)
                {
                    return;
                }

                // Stays empty when the configuration has no mapping, so child rows then match only
                // selections whose MappingItemId is the empty string.
                string preMappingItemId = "";

                for (int i = 1; i < worksheet.UsedRange.RowCount; i++)
                {
                    // Row order matters: a child row is matched with the mapping item ID of the
                    // nearest parent row above it, since the child's own ID cell was cleared.
                    var mappingItemId = worksheet.UsedRange.Cells[i, _mappingItemIdColIndex].Value;
                    var costObjectId = worksheet.UsedRange.Cells[i, _costObjectIdColIndex].Value;
                    if (costObjectId != null && costObjectId.ToString() != string.Empty)
                    {
                        var costObjectName = worksheet.UsedRange.Cells[i, _costObjectNameColIndex].Value.ToString();
                        var costObjectId1 = worksheet.UsedRange.Cells[i, _costObjectIdColIndex].Value.ToString();
                        var inputName = worksheet.UsedRange.Cells[i, _inputNameColIndex].Value.ToString();
                        var xAxisItemFullName = worksheet.UsedRange.Cells[i, _xAxisNameColIndex].Value.ToString();
                        var yAxisItemFullName = worksheet.UsedRange.Cells[i, _yAxisNameColIndex].Value.ToString();

                        // Full names are split back into group and item name, reversing the
                        // GetItemFullName call used when the sheet was filled.
                        var xAxisGroupAndName = CommonUtilities.SplitItemFullName(xAxisItemFullName);
                        var yAxisGroupAndName = CommonUtilities.SplitItemFullName(yAxisItemFullName);

                        var wbsXItemGroupName = xAxisGroupAndName.Item1;
                        var wbsXItemName = xAxisGroupAndName.Item2;
                        
                        var wbsYItemGroupName = yAxisGroupAndName.Item1;
                        var wbsYItemName = yAxisGroupAndName.Item2;

                        // SingleOrDefault returns null when no CER info row matches, and throws
                        // when more than one row has the same cost object and full name.
                        var cerInfo =
                            _reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectsTableName].AsEnumerable
                                (
                                    ).SingleOrDefault(
                                        r1 =>
                                            r1.Field<string>(NameDefinition.CostObjectID)
                                                .ToString() == costObjectId1 &&
                                            r1.Field<string>(NameDefinition.ItemFullName)
                                                .ToString() == xAxisItemFullName);
                        if (cerInfo == null)
                        {
                            throw new Exception(NameDefinition.ErrorCantFindCERItem + costObjectName + 
                                ":" + xAxisItemFullName);
                        }

                        var cerInfo1 =_reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectsTableName].AsEnumerable
                                (
                                    ).SingleOrDefault(
                                        r1 =>
                                            r1.Field<string>(NameDefinition.CostObjectID)
                                                .ToString() == costObjectId1 &&
                                            r1.Field<string>(NameDefinition.ItemFullName)
                                                .ToString() == yAxisItemFullName);
                        if (cerInfo1 == null)
                        {
                            throw new Exception(NameDefinition.ErrorCantFindCERItem + costObjectName + 
                                ":" + yAxisItemFullName);
                        }
                        // Short names come from the CER info rows, since the sheet shows only full
                        // names.
                        var wbsXItemGroupUid = cerInfo[NameDefinition.ItemGroupShortName].ToString();
                        var wbsXItemUid = cerInfo[NameDefinition.ItemShortName].ToString();
                        var wbsYItemGroupUid = cerInfo1[NameDefinition.ItemGroupShortName].ToString();
                        var wbsYItemUid = cerInfo1[NameDefinition.ItemShortName].ToString();

                        // The matched selection object is updated in place; a child row without a
                        // matching selection stops the save with an exception.
                        var cerSelection = cerSelections.FirstOrDefault(x => x.MappingItemId == preMappingItemId && x.CostObjectId == costObjectId1);
                        if (cerSelection != null)
                        {
                            cerSelection.InputName = inputName;

                            cerSelection.XAxisItemName = wbsXItemName;
                            cerSelection.XAxisItemGroupName = wbsXItemGroupName;

                            cerSelection.YAxisItemName = wbsYItemName;
                            cerSelection.YAxisItemGroupName = wbsYItemGroupName;

                            cerSelection.XAxisItemShortName = wbsXItemUid;
                            cerSelection.XAxisItemGroupShortName = wbsXItemGroupUid;

                            cerSelection.YAxisItemShortName = wbsYItemUid;
                            cerSelection.YAxisItemGroupShortName = wbsYItemGroupUid;
                        }
                        else
                        {
                            throw new Exception(NameDefinition.ErrorCantFindCERSelection);
                        }
                    }
                    else
                    {
                        // Parent rows carry no cost object ID; their mapping item ID is remembered
                        // for the child rows below them.
                        if (_reportEngine.ReportConfiguration.UserConfiguration.HasMapping())
                        {
                            preMappingItemId = mappingItemId.ToString();
                        }
                    }
                }
            }
            finally
            {
                wbViewCERForCosSelection.ReleaseLock();
            }
            // DialogResult and Close are reached only after every row was matched, because any
            // exception above leaves the handler first.
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Closes without writing anything back, so the selection objects keep their earlier
            // values.
            DialogResult = false;
            Close();
        }

        private void WbViewCERSelection_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Every key press is marked handled, so keyboard input never reaches the workbook
            // view.
            var wbview = (WorkbookView)sender;
            wbview.GetLock();
            try
            {
                e.Handled = true;
            }
            finally
            {
                wbview.ReleaseLock();
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Persists the user-scoped settings whenever the window closes, whether through OK,
            // Cancel or otherwise.
            Settings.Default.Save();
        }

        /// <summary>
        /// When the user picks a different input for a cost object, swaps that cost object's input
        /// row in the hidden validation sheet to the new input and, if the X axis currently shows
        /// an input, changes it to the new one.
        /// </summary>
        private void WbViewCERForCosSelection_RangeChanged(object sender, RangeChangedEventArgs e)
        {
            wbViewCERForCosSelection.GetLock();
            try
            {
                var worksheet = wbViewCERForCosSelection.ActiveWorksheet;
                // Acts only after the constructor finished, not during its own writes, and only on
                // the selection sheet.
                if (_isDataFilled && !_updatingValues && worksheet.Name == NameDefinition.WorksheetCERSelection)
                {
                    var colName = CommonUtilities.Worksheet.GetColumnNameFromAddress(e.Range.Address);
                    // Only column G is handled; the header check below confirms that it holds
                    // input names, since this handler works with cell addresses rather than the
                    // recorded column indices.
                    if (colName != "G")
                    {
                        return;
                    }
                    var selectedInputName = e.Range.Text;
                    var e1 = "$" + colName + "$1";
                    var cerInputRow = worksheet.Cells[e1].Value;
                    if (cerInputRow != null && cerInputRow.ToString() == NameDefinition.InputName)
                    {
                        var row = CommonUtilities.Worksheet.GetRowNameFromAddress(e.Range.Address);
                        // Column E is read as the changed row's cost object ID, and column H
                        // further down as its X axis cell.
                        var cerCosObjectIdCell = worksheet.Cells["$E$" + row].Value;
                        var selectedInputNameCell = e.Range.Value;
                        if (cerCosObjectIdCell != null && selectedInputNameCell != null)
                        {
                            var cerCosObjectId = cerCosObjectIdCell.ToString();
                            var inputName = selectedInputNameCell.ToString();
                            // Finds the CER info row for the chosen input of this cost object;
                            // with no match the validation sheet is left unchanged.
                            var cerInfo =
                                _reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectsTableName]
                                    .AsEnumerable()
                                    .FirstOrDefault(r => r[NameDefinition.CostObjectID].ToString() == cerCosObjectId &&
                                                            r[NameDefinition.ItemGroupShortName].ToString() ==
                                                            NameDefinition.Inputs &&
                                                            r[NameDefinition.ItemName].ToString() == inputName);
                            if (cerInfo != null)
                            {
                                var worksheetValidation =
                                    wbViewCERForCosSelection.ActiveWorkbook.Worksheets[
                                        NameDefinition.WorksheetCERValidationRef];
                                // The hidden sheet is unprotected only while it is rewritten and
                                // is protected again afterwards.
                                worksheetValidation.ProtectContents = false;
                                // Rows are scanned until the first empty cost object or group
                                // cell; column 0 holds the cost object ID, column 4 the group, and
                                // columns 1, 2 and 5 the item name, short name and full name that
                                // are rewritten.
                                for (int i = 0; i < worksheetValidation.UsedRange.RowCount; i++)
                                {
                                    var cosObjectId = worksheetValidation.UsedRange.Cells[i, 0].Value;
                                    if (cosObjectId == null)
                                    {
                                        break;
                                    }
                                    if (cosObjectId.ToString() != cerCosObjectId)
                                    {
                                        continue;
                                    }
                                    var itemGroupUid = worksheetValidation.UsedRange.Cells[i, 4].Value;
                                    if (itemGroupUid == null)
                                    {
                                        break;
                                    }

                                    if (itemGroupUid.ToString() == NameDefinition.Inputs)
                                    {
                                        // The flag suppresses this handler for the cell changes
                                        // written next, including the X axis cell on the selection
                                        // sheet.
                                        _updatingValues = true;
                                        worksheetValidation.UsedRange.Cells[i, 1].Value =
                                            cerInfo[NameDefinition.ItemName].ToString();
                                        worksheetValidation.UsedRange.Cells[i, 2].Value =
                                            cerInfo[NameDefinition.ItemShortName].ToString();
                                        worksheetValidation.UsedRange.Cells[i, 5].Value =
                                            cerInfo[NameDefinition.ItemFullName].ToString();

                                        // An X axis already set to an input would otherwise still
                                        // name the old input, which has just been replaced in this
                                        // cost object's validation rows.
                                        var xItemFullname = worksheet.Cells["$H$" + row].Value;
                                        if (xItemFullname != null &&
                                            xItemFullname.ToString().StartsWith(NameDefinition.Inputs))
                                        {
                                            worksheet.Cells["$H$" + row].Value =
                                                CommonUtilities.GetItemFullName(NameDefinition.Inputs, selectedInputName);
                                        }
                                        _updatingValues = false;
                                        // Only the first input row found for this cost object is
                                        // rewritten.
                                        break;
                                    }
                                }
                                worksheetValidation.ProtectContents = true;
                            }
                        }
                    }
                }
            }
            finally
            {
                wbViewCERForCosSelection.ReleaseLock();
            }
        }

        #endregion
    }
}
