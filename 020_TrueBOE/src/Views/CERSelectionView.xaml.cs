/*
 * Shows a grid with one row per cost object definition, pairing it with an input and X- and Y-axis
 * items chosen from drop-down lists. The constructor first builds two hidden, protected reference
 * sheets from the CER data set. Their lookup dictionaries then supply the list validation for the
 * visible selection sheet. Changing an input in column B rewrites the matching reference row. OK
 * rebuilds the configured selections from the grid and puts the previous list back if that fails.
 */
using SpreadsheetGear;
using SpreadsheetGear.Windows.Controls;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Data;
using TrueBOE.Model;
using System.Windows.Controls;

namespace TrueBOE.Views
{
    /// <summary>
    /// Interaction logic for CERSelectionView.xaml
    /// </summary>
    public partial class CERSelectionView : Window
    {
        private ReportEngine _reportEngine;
        /// <summary>
        /// Keyed first by axis group (XAxis or YAxis), then by the key GetNameKey builds from group
        /// and cost object definition name. Values become list validation sources for the axis
        /// cells. It stays null when there is no CER data or no selection for the chosen mapping,
        /// and the fill step then does nothing.
        /// </summary>
        private Dictionary<string, Dictionary<string, string>> _cerDict;
        /// <summary>
        /// Same shape as _cerDict, but filled from the info reference sheet and read only under the
        /// Inputs group, to give the input column its lists.
        /// </summary>
        private Dictionary<string, Dictionary<string, string>> _cerInputDict;
        /// <summary>
        /// Positions of the four known columns in the generated table, set after it is built. A
        /// value of -1 means the column is absent, so no cell takes that branch.
        /// </summary>
        private int _coDefinitionNameColIndex = -1;
        private int _inputNameColIndex = -1;
        private int _xAxisNameColIndex = -1;
        private int _yAxisNameColIndex = -1;
        /// <summary>
        /// Set only after the constructor has filled the sheet, so cell writes made while filling
        /// are ignored by the RangeChanged handler.
        /// </summary>
        private bool _isDataFilled = false;
        /// <summary>
        /// True while the RangeChanged handler writes cells itself, so the change events those
        /// writes raise are not handled a second time.
        /// </summary>
        private bool _updatingValues = false;
        /// <summary>
        /// The order matters here. Both reference sheets must be built before
        /// FillCERSelectionForCostObjectTypes, which returns early unless both dictionaries are
        /// set. The grid's context menu and edit commands are turned off first.
        /// </summary>
        public CERSelectionView(ReportEngine reportEngine)
        {
            InitializeComponent();
            _reportEngine = reportEngine;
            wbViewCERForCoTypesSelection.ContextMenu = null;
            wbViewCERForCoTypesSelection.AllowEditCommands = false;
            _cerDict = null;
            _cerInputDict = null;
            this.AddCERInfoReferenceWorksheet();
            this.AddCERValidationWorksheet();
            this.FillCERSelectionForCostObjectTypes();
            _isDataFilled = true;
        }
        /// <summary>
        /// Adds a hidden, content-protected sheet built from the whole CER info table and keeps the
        /// dictionary the helper returns. It returns without adding a sheet when the data set is
        /// missing or has no tables.
        /// </summary>
        private void AddCERInfoReferenceWorksheet()
        {
            DataSet cerDataSet = _reportEngine.ReportDataSource.CERDataSet;
            if (cerDataSet == null || cerDataSet.Tables.Count == 0)
            {
                return;
            }
            DataTable cerDataTable = _reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectTypesTableName];
            // GetLock and ReleaseLock in try/finally free the workbook lock even if the sheet
            // helper throws. Every workbook access in this class follows the same pattern.
            this.wbViewCERForCoTypesSelection.GetLock();
            try
            {
                IWorksheet worksheet = this.wbViewCERForCoTypesSelection.ActiveWorkbook.Worksheets.Add();
                worksheet.Name = NameDefinition.WorksheetCERInfoRef;
                this._cerInputDict = CommonUtilities.Worksheet.AddCERInfoReference(worksheet, cerDataTable, NameDefinition.CostObjectDefinitionName);
                worksheet.Visible = SheetVisibility.Hidden;
                worksheet.ProtectContents = true;
            }
            finally
            {
                this.wbViewCERForCoTypesSelection.ReleaseLock();
            }
        }
        /// <summary>
        /// Builds a filtered copy of the CER info table for axis validation. Clone copies only the
        /// schema, and ImportRow adds each kept row.
        /// </summary>
        private void AddCERValidationWorksheet()
        {
            DataSet cerDataSet = _reportEngine.ReportDataSource.CERDataSet;
            if (cerDataSet == null || cerDataSet.Tables.Count == 0)
            {
                return;
            }
            CERSelectionsForCostObjectType cerSelectionType = _reportEngine.ReportConfiguration.UserConfiguration.CERSelectionsForCostObjectTypes.FirstOrDefault(x => x.MappingName == _reportEngine.ReportConfiguration.UserConfiguration.SelectMappingName);
            if (cerSelectionType == null)
            {
                return;
            }
            DataTable cerDataTable = _reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectTypesTableName];
            DataTable cerValidationDataTable = cerDataTable.Clone();
            // An Inputs row is kept only when its item name equals the InputName configured for
            // its cost object definition. For example, if a definition's selection names input
            // "Qty", its other input rows are dropped. Resource rows are dropped when the
            // WBSActRes option is on, and every other row is kept.
            foreach(DataRow row in cerDataTable.Rows)
            {
                string itemGroupShortName = row[NameDefinition.ItemGroupShortName].ToString();
                if (itemGroupShortName == NameDefinition.Inputs)
                {
                    string coDefName = row[NameDefinition.CostObjectDefinitionName].ToString();
                    string inputName = row[NameDefinition.ItemName].ToString();
                    CERSelectionForCostObjectType cerSelection = cerSelectionType.CERSelectionForCostObjectTypes.FirstOrDefault(x => x.CostObjectDefinitionName == coDefName);
                    if (cerSelection == null)
                    {
                        // An Inputs row whose definition has no configured selection throws, and
                        // the constructor does not catch this.
                        throw new Exception(NameDefinition.ErrorCantFindCERSelection + ": " + coDefName);
                    }
                    if (inputName == cerSelection.InputName)
                    {
                        cerValidationDataTable.ImportRow(row);
                    }
                }
                else if (_reportEngine.ReportConfiguration.UserConfiguration.Options.WBSActRes &&
                         itemGroupShortName == NameDefinition.Resources)
                {
                    continue;
                }
                else
                {
                    cerValidationDataTable.ImportRow(row);
                }
            }

            this.wbViewCERForCoTypesSelection.GetLock();
            try
            {
                IWorksheet worksheet = this.wbViewCERForCoTypesSelection.ActiveWorkbook.Worksheets.Add();
                worksheet.Name = NameDefinition.WorksheetCERValidationRef;
                this._cerDict = CommonUtilities.Worksheet.AddCERValidationReference(worksheet, cerValidationDataTable, NameDefinition.CostObjectDefinitionName);
                worksheet.Visible = SheetVisibility.Hidden;
                worksheet.ProtectContents = true;
            }
            finally
            {
                this.wbViewCERForCoTypesSelection.ReleaseLock();
            }
        }
        /// <summary>
        /// Builds an in-memory table of the current selections for the chosen mapping. It then
        /// writes that table to the sheet at index 0 as a header row plus one row per selection,
        /// attaching list validation cell by cell.
        /// </summary>
        private void FillCERSelectionForCostObjectTypes()
        {
            DataSet cerDataSet = _reportEngine.ReportDataSource.CERDataSet;
            if (cerDataSet == null || cerDataSet.Tables.Count == 0 ||
                 _cerDict == null || this._cerInputDict == null)
            {
                return;
            }
            CERSelectionsForCostObjectType cerSelections = _reportEngine.ReportConfiguration.UserConfiguration.CERSelectionsForCostObjectTypes.FirstOrDefault(x => x.MappingName == _reportEngine.ReportConfiguration.UserConfiguration.SelectMappingName);
            if (cerSelections == null)
            {
                return;
            }
            var topTable = new System.Data.DataTable();
            // Columns and their types come from the configuration's dictionary in its enumeration
            // order. Any column other than the four handled below is left as DBNull in every row.
            foreach (var kvp in _reportEngine.ReportConfiguration.CERColumnToDataTypeDict)
            {
                topTable.Columns.Add(kvp.Key, kvp.Value);
            }
            foreach (CERSelectionForCostObjectType row in cerSelections.CERSelectionForCostObjectTypes)
            {
                System.Data.DataRow dataRow = topTable.NewRow();
                foreach (DataColumn column in topTable.Columns)
                {
                    if (column.ColumnName == NameDefinition.CostObjectDefinitionName)
                    {
                        dataRow[NameDefinition.CostObjectDefinitionName] = row.CostObjectDefinitionName;
                    }
                    else if (column.ColumnName == NameDefinition.InputName)
                    {
                        dataRow[NameDefinition.InputName] = row.InputName;
                    }
                    else if (column.ColumnName == NameDefinition.XAxisName)
                    {
                        // Axis cells show the full name combined from group and item names.
                        // OK_Click later splits it back with SplitItemFullName.
                        dataRow[NameDefinition.XAxisName] = CommonUtilities.GetItemFullName(row.XAxisItemGroupName, row.XAxisItemName);
                    }
                    else if (column.ColumnName == NameDefinition.YAxisName)
                    {
                        dataRow[NameDefinition.YAxisName] = CommonUtilities.GetItemFullName(row.YAxisItemGroupName, row.YAxisItemName);
                    }
                }
                topTable.Rows.Add(dataRow);
            }
            _coDefinitionNameColIndex = topTable.Columns.IndexOf(NameDefinition.CostObjectDefinitionName);
            _inputNameColIndex = topTable.Columns.IndexOf(NameDefinition.InputName);
            _xAxisNameColIndex = topTable.Columns.IndexOf(NameDefinition.XAxisName);
            _yAxisNameColIndex = topTable.Columns.IndexOf(NameDefinition.YAxisName);
            this.wbViewCERForCoTypesSelection.GetLock();
            try
            {
                // Selecting the sheet at index 0 makes it the ActiveWorksheet that is renamed and
                // filled below.
                this.wbViewCERForCoTypesSelection.ActiveWorkbook.Worksheets[0].Select();
                IWorksheet worksheet = this.wbViewCERForCoTypesSelection.ActiveWorksheet;
                worksheet.Name = NameDefinition.WorksheetCERSelection;
                IRange cells = worksheet.Cells;
                int colIndex = 0;
                foreach (DataColumn column in topTable.Columns)
                {
                    var colname = column.ColumnName;
                    cells[0, colIndex].Value = colname;
                    cells[0, colIndex].Font.Bold = true;
                    colIndex++;
                }
                // Data rows start at sheet row 1 because row 0 holds the headers. Each row's cost
                // object definition name is part of every lookup key built for it.
                for (int rowIndex = 0; rowIndex < topTable.Rows.Count; rowIndex++)
                {
                    var costObjectDefintionName = topTable.Rows[rowIndex][NameDefinition.CostObjectDefinitionName].ToString();
                    for (int colIndex2 = 0; colIndex2 < topTable.Columns.Count; colIndex2++)
                    {
                        IRange cell = cells[rowIndex + 1, colIndex2];
                        cell.Value = topTable.Rows[rowIndex][colIndex2];

                        if (colIndex2 == _inputNameColIndex)
                        {
                            string nameKey = CommonUtilities.GetNameKey(NameDefinition.Inputs, costObjectDefintionName);
                            if (_cerInputDict[NameDefinition.Inputs].ContainsKey(nameKey))
                            {
                                // The dictionary value is the list source with a Stop alert, so
                                // the cell accepts only entries from that list. Cells whose key is
                                // missing get no validation.
                                cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Between,
                                   _cerInputDict[NameDefinition.Inputs][nameKey], null);
                            }
                        } 
                        else if (colIndex2 == _xAxisNameColIndex)
                        {
                            string nameKey = CommonUtilities.GetNameKey(NameDefinition.XAxis, costObjectDefintionName);
                            if (_cerDict[NameDefinition.XAxis].ContainsKey(nameKey))
                            {
                                cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Between,
                                   _cerDict[NameDefinition.XAxis][nameKey], null);
                            }
                        }
                        else if (colIndex2 == _yAxisNameColIndex)
                        {
                            string nameKey = CommonUtilities.GetNameKey(NameDefinition.YAxis
                                , costObjectDefintionName);
                            if (_cerDict[NameDefinition.YAxis].ContainsKey(nameKey))
                            {
                                cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Stop, ValidationOperator.Between,
                                    _cerDict[NameDefinition.YAxis][nameKey], null);
                            }
                        }
                    }
                }
                CommonUtilities.Worksheet.FormatWorksheet(worksheet, false, true, false, true);
            }
            catch (System.Exception e)
            {
                MessageBox.Show(e.Message);
            }
            finally
            {
                this.wbViewCERForCoTypesSelection.ReleaseLock();
            }
        }

        /// <summary>
        /// Acts only after initial filling, outside its own writes, on the selection sheet, and
        /// only for column B when its row-1 header equals the input column name.
        /// </summary>
        private void WbViewCERForCoTypesSelection_RangeChanged(object sender, RangeChangedEventArgs e)
        {
            this.wbViewCERForCoTypesSelection.GetLock();
            try
            {
                IWorksheet worksheet = this.wbViewCERForCoTypesSelection.ActiveWorksheet;
                if (this._isDataFilled && !this._updatingValues && worksheet.Name == NameDefinition.WorksheetCERSelection)
                {
                    string columnAddress = CommonUtilities.Worksheet.GetColumnNameFromAddress(e.Range.Address);
                    if (columnAddress != "B")
                    {
                        return;
                    }
                    string inputName = e.Range.Text;
                    string headerAddress = "$" + columnAddress + "$1";
                    object rowHeader = worksheet.Cells[headerAddress].Value;
                    if (rowHeader != null && rowHeader.ToString() == NameDefinition.InputName)
                    {
                        string rowAddress = CommonUtilities.Worksheet.GetRowNameFromAddress(e.Range.Address);

                        object vCoTypeName = worksheet.Cells["$A$" + rowAddress].Value;
                        object vInputName = e.Range.Value;
                        if (vCoTypeName != null && vInputName != null)
                        {
                            string coTypeName = vCoTypeName.ToString();
                            string colTypeInputName = vInputName.ToString();

                            // Finds the CER row for this row's cost object definition (column A)
                            // in the Inputs group with the newly entered input name. If none
                            // matches, nothing is changed.
                            DataRow inputDataRow = this._reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectTypesTableName].AsEnumerable().FirstOrDefault(r =>
                            r[NameDefinition.CostObjectDefinitionName].ToString() == coTypeName &&
                            r[NameDefinition.ItemGroupShortName].ToString() == NameDefinition.Inputs &&
                            r[NameDefinition.ItemName].ToString() == colTypeInputName);

                            if (inputDataRow != null)
                            {
                                IWorksheet cerValidationWorksheet = this.wbViewCERForCoTypesSelection.ActiveWorkbook.Worksheets[NameDefinition.WorksheetCERValidationRef];
                                // The reference sheet is unprotected only for this rewrite and
                                // protected again afterwards.
                                cerValidationWorksheet.ProtectContents = false;
                                // Scans the reference sheet's used range for the first row with
                                // this definition in column 0 and Inputs in column 4. The scan
                                // stops early at an empty cell in either column. That row's item
                                // name, short name and full name (columns 1, 2 and 5) take the new
                                // input's values.
                                for (int rowCount = 0; rowCount < cerValidationWorksheet.UsedRange.RowCount; rowCount++)
                                {
                                    object rowCoTypeName = cerValidationWorksheet.UsedRange.Cells[rowCount, 0].Value;
                                    if (rowCoTypeName == null)
                                    {
                                        break;
                                    }
                                    else if (rowCoTypeName.ToString() != coTypeName)
                                    {
                                        continue;
                                    }
                                    else
                                    {
                                        object rowItemGroupShortName = cerValidationWorksheet.UsedRange.Cells[rowCount, 4].Value;
                                        if (rowItemGroupShortName == null)
                                        {
                                            break;
                                        }
                                        else if (rowItemGroupShortName.ToString() == NameDefinition.Inputs)
                                        {
                                            // The flag is raised before any write because these
                                            // writes raise RangeChanged again.
                                            this._updatingValues = true;
                                            cerValidationWorksheet.UsedRange.Cells[rowCount, 1].Value = inputDataRow[NameDefinition.ItemName].ToString();
                                            cerValidationWorksheet.UsedRange.Cells[rowCount, 2].Value = inputDataRow[NameDefinition.ItemShortName].ToString();
                                            cerValidationWorksheet.UsedRange.Cells[rowCount, 5].Value = inputDataRow[NameDefinition.ItemFullName].ToString();

                                            // If column C of the edited row currently names an
                                            // Inputs item, it is replaced with the full name of
                                            // the newly chosen input. That name is built from the
                                            // edited cell's text.
                                            object cerItemFullName = worksheet.Cells["$C$" + rowAddress].Value;
                                            if (cerItemFullName != null && cerItemFullName.ToString().StartsWith(NameDefinition.Inputs))
                                            {
                                                worksheet.Cells["$C$" + rowAddress].Value = CommonUtilities.GetItemFullName(NameDefinition.Inputs, inputName);
                                            }
                                            this._updatingValues = false;
                                            break;
                                        }
                                    }
                                }
                                cerValidationWorksheet.ProtectContents = true;
                            }

                        }
                    }
                }

            }
            finally
            {
                this.wbViewCERForCoTypesSelection.ReleaseLock();
            }
        }

        /// <summary>
        /// Asks for confirmation with No as the default button. It then rebuilds the selection list
        /// for the chosen mapping from the grid and tells the report engine to apply it.
        /// </summary>
        private void OK_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show(NameDefinition.PromptApplyCERSelection,
                NameDefinition.MessageBoxTitleApplyDefaultCER,
                MessageBoxButton.YesNo, MessageBoxImage.Question,
                MessageBoxResult.No) == MessageBoxResult.No)
            {
                return;
            }

            CERSelectionsForCostObjectType cerSelections = _reportEngine.ReportConfiguration.UserConfiguration.CERSelectionsForCostObjectTypes.FirstOrDefault(x => x.MappingName == _reportEngine.ReportConfiguration.UserConfiguration.SelectMappingName);
            if (cerSelections == null)
            {
                return;
            }

            // The snapshot is taken before clearing so the catch block can restore the old
            // selections if anything in the try fails.
            var previousSelections = cerSelections.CERSelectionForCostObjectTypes.ToList();
            cerSelections.CERSelectionForCostObjectTypes.Clear();

            this.wbViewCERForCoTypesSelection.GetLock();
            try
            {
                IWorksheet worksheet = this.wbViewCERForCoTypesSelection.ActiveWorksheet;
                // Starts at row 1 to skip the header row. The ActiveWorksheet is taken to be the
                // selection sheet.
                for (int rowIndex = 1; rowIndex < worksheet.UsedRange.RowCount; rowIndex++)
                {
                    string xAxisItemFullName = worksheet.Cells[rowIndex, _xAxisNameColIndex].Value.ToString();
                    string yAxisItemFullName = worksheet.Cells[rowIndex, _yAxisNameColIndex].Value.ToString();
                    Tuple<string, string> xAxisItemFullNameSplit = CommonUtilities.SplitItemFullName(xAxisItemFullName);
                    Tuple<string, string> yAxisItemFullNameSplit = CommonUtilities.SplitItemFullName(yAxisItemFullName);

                    CERSelectionForCostObjectType cerSelection = new CERSelectionForCostObjectType();
                    cerSelection.CostObjectDefinitionName = worksheet.Cells[rowIndex, 0].Value.ToString();
                    cerSelection.InputName = worksheet.Cells[rowIndex, _inputNameColIndex].Value.ToString();
                    cerSelection.XAxisItemGroupName = xAxisItemFullNameSplit.Item1;
                    cerSelection.XAxisItemName = xAxisItemFullNameSplit.Item2;
                    cerSelection.YAxisItemGroupName = yAxisItemFullNameSplit.Item1;
                    cerSelection.YAxisItemName = yAxisItemFullNameSplit.Item2;
                    string coDefName = worksheet.Cells[rowIndex, _coDefinitionNameColIndex].Value.ToString();

                    DataTable cerDataTable = _reportEngine.ReportDataSource.CERDataSet.Tables[NameDefinition.CERInfoForCostObjectTypesTableName];
                    // SingleOrDefault throws when more than one CER row matches a definition and
                    // full name. No match throws explicitly below. Both cases reach the catch that
                    // restores the list.
                    var xAxisDataRow = cerDataTable.AsEnumerable().SingleOrDefault(r=>r.Field<string>(NameDefinition.CostObjectDefinitionName).ToString() == coDefName &&
                                                                                r.Field<string>(NameDefinition.ItemFullName).ToString() == xAxisItemFullName);
                    if (xAxisDataRow == null)
                    {
                        throw new Exception(
                            NameDefinition.ErrorCantFindCERItem + coDefName + ":" + xAxisItemFullName);
                    }

                    var yAxisDataRow = cerDataTable.AsEnumerable().SingleOrDefault(r => r.Field<string>(NameDefinition.CostObjectDefinitionName).ToString() == coDefName &&
                                                                                r.Field<string>(NameDefinition.ItemFullName).ToString() == yAxisItemFullName);
                    if (yAxisDataRow == null)
                    {
                        throw new Exception(NameDefinition.ErrorCantFindCERItem + coDefName + ":" + yAxisItemFullName);
                    }

                    // Short names come from the matched CER rows, not from the grid text.
                    cerSelection.XAxisItemGroupShortName = xAxisDataRow[NameDefinition.ItemGroupShortName].ToString();
                    cerSelection.XAxisItemShortName = xAxisDataRow[NameDefinition.ItemShortName].ToString();
                    cerSelection.YAxisItemGroupShortName = yAxisDataRow[NameDefinition.ItemGroupShortName].ToString();
                    cerSelection.YAxisItemShortName = yAxisDataRow[NameDefinition.ItemShortName].ToString();
                    cerSelections.CERSelectionForCostObjectTypes.Add(cerSelection);
                }
                // Reached only when every row converted. The dialog then closes with DialogResult
                // true.
                _reportEngine.UpdateCERSelectionForCostObjects();
                DialogResult = true;
                this.Close();
            }
            catch (System.Exception ex)
            {
                // Puts the snapshot back so the configuration is as it was before OK, then shows
                // the error and leaves the dialog open.
                cerSelections.CERSelectionForCostObjectTypes.Clear();
                foreach (var previousSelection in previousSelections)
                {
                    cerSelections.CERSelectionForCostObjectTypes.Add(previousSelection);
                }
                MessageBox.Show(ex.Message);
            }
            finally
            {
                this.wbViewCERForCoTypesSelection.ReleaseLock();
            }
        }
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }
        /// <summary>
        /// Marks every key event handled in the preview phase, so keystrokes never reach the
        /// workbook view.
        /// </summary>
        private void wbViewCERForCoTypesSelection_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            WorkbookView wbView = (WorkbookView)sender;

            wbView.GetLock();
            try
            {
                e.Handled = true;
            }
            finally
            {
                wbView.ReleaseLock();
            }
        }
    }
}
