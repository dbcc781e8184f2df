/*
 * Hosts a SpreadsheetGear workbook view that shows the view model's mapping table as an editable
 * sheet and writes edits back to the view model. Initialize must supply the view model before
 * anything else runs. Update builds the column dictionary from the view model's column-to-type
 * map, loads the table into the sheet, and records the column widths. Each button and key handler
 * takes the view lock, runs a sheet command, and then usually calls SyncChanges. SyncChanges
 * clears the old duplicate warning and looks for rows that share all four key values; it then
 * either pushes the sheet to the view model through Refresh or marks the duplicate rows in red.
 * Row 0 holds the column names and is protected from edits, and typed or pasted values are
 * filtered by column type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Collections;
using EMViewerViewModel.ViewModel;

namespace EMViewerTree
{
    /// <summary>
    /// Describes one mapping column. Index is its zero-based position as assigned in
    /// FillColumnDict, Type is the value type supplied by the view model, and Width is the width
    /// that ResetColBtnClicked restores.
    /// </summary>
    public class Column
    {
        public int Index { get; set; }
        public Type Type { get; set; }
        public double Width { get; set; }
    }

    /// <summary>
    /// Holds the rows of the single duplicate group found by ValidateWorksheet and the message
    /// shown on those rows. UpdateWarning reads both values to set the red marking and later to
    /// clear it.
    /// </summary>
    public class ValidationResults
    {
        public List<int> RowIndexes { get; set; }
        public string ErrorMessage { get; set; }
        public ValidationResults()
        {
            RowIndexes = new List<int>();
            ErrorMessage = string.Empty;
        }

        public void Clear()
        {
            RowIndexes.Clear();
            ErrorMessage = string.Empty;
        }
    }
    /// <summary>
    /// Interaction logic for EditMappingUC.xaml
    /// </summary>
    public partial class EditMappingUC : UserControl
    {
        private MainWindowViewModel _mvm;
        /// <summary>
        /// Keyed by column header text. FillColumnDict fills it once and only Clear empties it, so
        /// its Count also sets which sheet columns count as editable.
        /// </summary>
        private Dictionary<string, Column> _colDict = new Dictionary<string, Column>();
        private ValidationResults _validationResults = new ValidationResults();
        private string WBSCol = "WBS";
        private string CostObjectCol = "Cost Object";
        private string ActivityCol = "Activity";
        private string ResourceCol = "Resource";
        private string MappingTableName = "Mapping";

        /// <summary>
        /// Refresh sets this to false just before pushing the sheet into the view model, so the
        /// next Update call skips reloading the sheet once.
        /// </summary>
        private bool _shouldUpdateWorksheet = true;

        public EditMappingUC()
        {
            InitializeComponent();
            WBEditMapping.ContextMenu = null;
        }

        /// <summary>
        /// Must run before Update or any edit handler, because those dereference _mvm.
        /// </summary>
        public void Initialize(MainWindowViewModel mvm)
        {
            _mvm = mvm;
        }

        /// <summary>
        /// StoreDefaultColumnWidth needs both the column dictionary and the filled sheet, so it
        /// runs after FillColumnDict and FillWorkbookView.
        /// </summary>
        public void Update()
        {
            if(_shouldUpdateWorksheet)
            {
                FillColumnDict();
                FillWorkbookView(WBEditMapping);
                StoreDefaultColumnWidth(WBEditMapping);
                EnableDisableControls(WBEditMapping);
            }
            // The flag is reset whether or not the reload ran, so a skip triggered by Refresh
            // lasts for exactly one Update.
            _shouldUpdateWorksheet = true;
        }

        /// <summary>
        /// Emptying the column dictionary makes the next Update rebuild it from the view model.
        /// </summary>
        public void Clear()
        {
            ClearInternals(WBEditMapping);
        }

        private void AddBtn_Click(object sender, RoutedEventArgs e)
        {
            AddBtnClicked(WBEditMapping);
        }

        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            DeleteBtnClicked(WBEditMapping);
        }

        private void CutBtn_Click(object sender, RoutedEventArgs e)
        {
            CutBtnClicked(WBEditMapping);
        }

        private void CopyBtn_Click(object sender, RoutedEventArgs e)
        {
            CopyBtnClicked(WBEditMapping);
        }

        private void PasteBtn_Click(object sender, RoutedEventArgs e)
        {
            PasteBtnClicked(WBEditMapping);
        }

        private void AutofitColBtn_Click(object sender, RoutedEventArgs e)
        {
            AutofitColBtnClicked(WBEditMapping);
        }

        private void ResetColBtn_Click(object sender, RoutedEventArgs e)
        {
            ResetColBtnClicked(WBEditMapping);
        }

        private void RemoveAllFiltersBtn_Click(object sender, RoutedEventArgs e)
        {
            RemoveAllFiltersBtnClicked(WBEditMapping);
        }
        private void UndoBtn_Click(object sender, RoutedEventArgs e)
        {
            UndoBtnClicked(WBEditMapping);
        }

        private void RedoBtn_Click(object sender, RoutedEventArgs e)
        {
            RedoBtnClicked(WBEditMapping);
        }

        private void WBEditMapping_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The check is on the active cell, not on the key. On the header row, or to the right
            // of the mapping columns, every key press is swallowed, so nothing can be typed there.
            if (!IsEditableCell(WBEditMapping))
            {
                e.Handled = true;
            }
        }

        private void WBEditMapping_KeyUp(object sender, KeyEventArgs e)
        {
            KeyUpped(WBEditMapping, e.Key);
        }

        private void WBEditMapping_CellEndEdit(object sender, SpreadsheetGear.Windows.Controls.CellEndEditEventArgs e)
        {
            // The string CellEditEnded returns replaces what the user typed, so an empty return
            // blanks the cell.
            e.Entry = CellEditEnded(WBEditMapping, e.Entry);
        }

        private void WBEditMapping_RangeSelectionChanged(object sender, SpreadsheetGear.Windows.Controls.RangeSelectionChangedEventArgs e)
        {
            RangeSelectionChanged(WBEditMapping);
        }

        private void WBEditMapping_RangeChanged(object sender, SpreadsheetGear.Windows.Controls.RangeChangedEventArgs e)
        {
            RangeChanged(e.Range);
        }

        private void AddBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                SpreadsheetGear.IRange rangeToBeInserted = wbv.RangeSelection;
                // When the selection is not whole rows, the active cell's row is inserted instead.
                // A header-row active cell is moved to row 1 so the new row lands below the
                // header. Example: an active cell at row index 4 gives the reference "5:5", and a
                // blank row is inserted there.
                if (!wbv.RangeSelection.IsEntireRows)
                {
                    int row = wbv.ActiveCell.Row;
                    if (wbv.ActiveCell.Row == 0)
                    {
                        row = 1;
                    }
                    string cellRowReference = GetCellRowReference(row);
                    rangeToBeInserted = wbv.ActiveWorksheet.Cells[cellRowReference];
                }

                SpreadsheetGear.Commands.CommandManager commandManager = wbv.ActiveCommandManager;
                SpreadsheetGear.Commands.Command insertCommand = commandManager.CreateCommandInsert(rangeToBeInserted);
                commandManager.Execute(insertCommand);
                EnableDisableControls(wbv);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void DeleteBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                // The header row cannot be deleted, so the button does nothing while the active
                // cell is in it.
                if (wbv.ActiveCell.Row == 0)
                {
                    return;
                }
                SpreadsheetGear.IRange rangeToBeDeleted = wbv.RangeSelection;

                // A partial selection widens to the active cell's whole row, so exactly one row is
                // removed in that case.
                if (!wbv.RangeSelection.IsEntireRows)
                {
                    string cellRowReference = GetCellRowReference(wbv.ActiveCell.Row);
                    rangeToBeDeleted = wbv.ActiveWorksheet.Cells[cellRowReference];
                }

                SpreadsheetGear.Commands.CommandManager commandManager = wbv.ActiveCommandManager;
                SpreadsheetGear.Commands.Command deleteCommand = commandManager.CreateCommandDelete(rangeToBeDeleted);
                commandManager.Execute(deleteCommand);

                EnableDisableControls(wbv);
                // Runs after the delete, so the duplicate check and the view model both see the
                // sheet without the removed rows.
                SyncChanges(wbv);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void CutBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                if (wbv.ActiveCell.Row == 0)
                {
                    return;
                }
                wbv.Cut();
                // Cut changes the sheet, so the result is validated and synced. Copy, below,
                // leaves the sheet unchanged and does not sync.
                SyncChanges(wbv);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void CopyBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                if (wbv.ActiveCell.Row == 0)
                {
                    return;
                }
                wbv.Copy();
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void PasteBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                if (wbv.ActiveCell.Row == 0)
                {
                    return;
                }
                wbv.Paste();
                // Pasted cells first go through ValidateRange, which blanks values in the wrong
                // column or of the wrong type. SyncChanges then checks for duplicates and pushes
                // the sheet to the view model.
                ValidateRange(wbv);
                SyncChanges(wbv);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void AutofitColBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                wbv.ActiveWorksheet.UsedRange.Columns.AutoFit();
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void ResetColBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                foreach (KeyValuePair<string, Column> kvpair in _colDict)
                {
                    // Restores each mapping column to the width stored in _colDict. That is either
                    // the width captured right after loading or a later one recorded by
                    // RangeChanged.
                    wbv.ActiveWorksheet.UsedRange[0, kvpair.Value.Index].ColumnWidth = kvpair.Value.Width;
                }
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void RemoveAllFiltersBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                wbv.ActiveWorksheet.AutoFilter.ShowAllData();
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void UndoBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                SpreadsheetGear.Commands.CommandManager commandManager = wbv.ActiveCommandManager;
                // Undo and redo act only when the command manager has a step to replay. Afterwards
                // the sheet is revalidated and synced like any other edit.
                if (commandManager.CanUndo)
                {
                    commandManager.Undo();
                    EnableDisableControls(wbv);
                    SyncChanges(wbv);
                }
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void RedoBtnClicked(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                SpreadsheetGear.Commands.CommandManager commandManager = wbv.ActiveCommandManager;
                if (commandManager.CanRedo)
                {
                    commandManager.Redo();
                    EnableDisableControls(wbv);
                    SyncChanges(wbv);
                }
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        /// <summary>
        /// The column is identified by the header text in row 0. Numeric columns accept only empty
        /// input or a number above zero, so "0", "-3" or "abc" become an empty string. WBS entries
        /// are replaced by the view model's GetWBSItemFullName result, and other columns keep the
        /// entry as typed.
        /// </summary>
        private string CellEditEnded(SpreadsheetGear.Windows.Controls.WorkbookView wbv, string entry)
        {
            wbv.GetLock();
            try
            {
                string colName = GetColumnName(wbv.ActiveWorksheet, wbv.ActiveCell);
                if (IsNumericType(colName))
                {
                    if (IsPositiveNumericValue(entry))
                    {
                        return entry;
                    }
                    return string.Empty;
                }

                if (IsExpectedColumn(wbv.ActiveWorksheet, wbv.ActiveCell, WBSCol))
                {
                    return _mvm.GetWBSItemFullName(entry);
                }
                return entry;
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void KeyUpped(SpreadsheetGear.Windows.Controls.WorkbookView wbv, Key key)
        {
            wbv.GetLock();
            try
            {
                EnableDisableControls(wbv);
                // A Delete key press goes straight to Refresh rather than through SyncChanges, so
                // the cleared cells reach the view model without a duplicate check.
                if (key == Key.Delete)
                {
                    Refresh(wbv);
                }
                // A keyboard paste does not pass through PasteBtnClicked, so the pasted selection
                // is filtered here.
                if (IsCtrlXPressed(key, Key.V))
                {
                    CtrlVPressed(WBEditMapping);
                }
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void RangeSelectionChanged(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                // Every change of selection revalidates the whole sheet and, when there are no
                // duplicates, pushes it to the view model.
                SyncChanges(wbv);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void SyncChanges(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            SpreadsheetGear.IWorksheet ws = wbv.ActiveWorksheet;
            // Old warning rows are unmarked first, using _validationResults from the previous run,
            // before ValidateWorksheet can replace them. In the reverse order the earlier red rows
            // would stay red. While duplicates remain, the view model is not updated.
            UpdateWarning(ws, false);

            bool isValid = ValidateWorksheet(ws);
            if (isValid)
            {
                Refresh(wbv);
            }
            else
            {
                UpdateWarning(ws, true);
            }
        }

        private void Refresh(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            // Returns without touching the view model when the data set has no table named
            // "Mapping". FillWorksheet names the sheet after the source table, and this lookup
            // depends on that name.
            DataTable dt = WorkbookToDataTable(wbv.ActiveWorkbook);
            if (dt == null)
            {
                return;
            }
            _shouldUpdateWorksheet = false;
            _mvm.FromMappingTable(dt);
        }

        /// <summary>
        /// For each flagged row, only mapping columns 0 to _colDict.Count - 1 are touched. Existing
        /// validation is deleted first, so Add starts from a cell with no validation. With
        /// showWarning the cells turn red and get an input-only warning that shows the duplicate
        /// message; otherwise their font is set back to black.
        /// </summary>
        private void UpdateWarning(SpreadsheetGear.IWorksheet worksheet, bool showWarning)
        {
            foreach (int index in _validationResults.RowIndexes)
            {
                for (int column = 0; column < _colDict.Count; column++)
                {
                    SpreadsheetGear.IRange range = worksheet.Cells[index, column];
                    SpreadsheetGear.IValidation validation = range.Validation;
                    validation.Delete();
                    if (showWarning)
                    {
                        range.Font.Color = SpreadsheetGear.Colors.Red;
                        validation.Add(SpreadsheetGear.ValidationType.InputOnly, SpreadsheetGear.ValidationAlertStyle.Warning, SpreadsheetGear.ValidationOperator.Default, null, null);
                        validation.InputMessage = _validationResults.ErrorMessage;
                    }
                    else
                    {
                        range.Font.Color = SpreadsheetGear.Colors.Black;
                    }
                }
            }
        }

        private void LocateMeInTree(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            if (wbv.RangeSelection.Address != wbv.ActiveCell.Address)
            {
                return;
            }
            SpreadsheetGear.IRange activeCell = wbv.ActiveCell;
            if (activeCell == null)
            {
                return;
            }
            string cosVal = wbv.ActiveWorksheet.Cells[activeCell.Row, 0].Text;
            string actVal = wbv.ActiveWorksheet.Cells[activeCell.Row, 1].Text;
            string resVal = wbv.ActiveWorksheet.Cells[activeCell.Row, 2].Text;
            string wbsVal = wbv.ActiveWorksheet.Cells[activeCell.Row, 3].Text;

            if (activeCell.Column == 0)
            {
                // cos
                _mvm.LocateMeInTree(cosVal, string.Empty, string.Empty, wbsVal);
            }
            else if (activeCell.Column == 1)
            {
                // act
                _mvm.LocateMeInTree(cosVal, actVal, string.Empty, wbsVal);
            }
            else
            {
                // res
                _mvm.LocateMeInTree(cosVal, actVal, resVal, wbsVal);
            }
        }

        private void RangeChanged(SpreadsheetGear.IRange range)
        {
            // Only single-cell changes are considered. A change in the header row within the
            // mapping columns records that column's current width under its header name, for
            // ResetColBtnClicked to restore.
            if (range.RowCount > 1 || range.ColumnCount > 1)
            {
                return;
            }

            if (IsTopRow(range) && IsColumnWithinRange(range))
            {
                object value = range.Worksheet.Cells[0, range.Column].Value;
                if (value == null)
                {
                    return;
                }
                string key = value.ToString();
                if (_colDict.ContainsKey(key))
                {
                    _colDict[key].Width = range.ColumnWidth;
                }
            }            
        }

        private DataTable WorkbookToDataTable(SpreadsheetGear.IWorkbook workbook)
        {
            // The whole workbook is read into a DataSet, and only the table named by
            // MappingTableName is taken from it; the result is null when that table is absent.
            DataSet ds = workbook.GetDataSet(SpreadsheetGear.Data.GetDataFlags.None);
            return GetDataTable(ds, MappingTableName);
        }

        private void FillColumnDict()
        {
            // Returns once the dictionary is filled, so column indexes stay fixed until Clear.
            // Indexes follow the enumeration order of the view model's dictionary starting at 0.
            // Each value must be a Type, or the cast throws. Width starts at 10 and is replaced by
            // StoreDefaultColumnWidth once the sheet is filled.
            if (_colDict.Count > 0)
            {
                return;
            }
            IDictionaryEnumerator dictionaryEnumerator = _mvm.GetMappingColumnAndTypes().GetEnumerator();
            int index = 0;
            while(dictionaryEnumerator.MoveNext())
            {
                string colName = dictionaryEnumerator.Key.ToString();
                Column col = new Column
                {
                    Index = index,
                    Type = (Type)dictionaryEnumerator.Value,
                    Width = 10
                };
                _colDict.Add(colName, col);
                index = index + 1;
            }
        }

        private void FillWorkbookView(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            if (wbv == null)
            {
                return;
            }
            wbv.GetLock();
            try
            {
                DataTable dt = _mvm.ToMappingTable();
                // The view model's mapping table replaces the workbook's whole content.
                WorksheetMethods.WorkbookFromDataTable(wbv.ActiveWorkbook, dt);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void StoreDefaultColumnWidth(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                // The widths read here, right after loading, become the values the reset button
                // returns to.
                SpreadsheetGear.IRange usedRange = wbv.ActiveWorksheet.UsedRange;
                foreach(KeyValuePair<string, Column> kvpair in _colDict)
                {
                    Column colValue = kvpair.Value;
                    colValue.Width = usedRange.Columns[0, colValue.Index].ColumnWidth;
                }
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void ClearInternals(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            _colDict.Clear();
            _shouldUpdateWorksheet = true;
            wbv.GetLock();
            try
            {
                wbv.ActiveWorksheet.Cells.Clear();
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        /// <summary>
        /// Searches linearly by exact, case-sensitive table name. Returns null for a null data set,
        /// an empty name or no match.
        /// </summary>
        private DataTable GetDataTable(DataSet ds, string tableName)
        {
            if (ds == null || string.IsNullOrEmpty(tableName))
            {
                return null;
            }
            for (int i = 0; i < ds.Tables.Count; i++)
            {
                DataTable dt = ds.Tables[i];
                if (dt.TableName == tableName)
                {
                    return dt;
                }
            }
            return null;
        }

        private void CtrlVPressed(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            wbv.GetLock();
            try
            {
                ValidateRange(wbv);
            }
            finally
            {
                wbv.ReleaseLock();
            }
        }

        private void EnableDisableControls(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
        }

        /// <summary>
        /// Walks every cell of the selection, skipping the header row. Cells right of the mapping
        /// columns are blanked. In the WBS column, text the view model rejects as a full name is
        /// blanked. In double-typed columns, any nonempty value whose text does not parse as a
        /// double is blanked. Unlike CellEditEnded, this keeps zero and negative numbers.
        /// </summary>
        private void ValidateRange(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            SpreadsheetGear.IWorksheet worksheet = wbv.ActiveWorksheet;
            foreach (SpreadsheetGear.IRange range in wbv.RangeSelection)
            {
                if (IsTopRow(range))
                {
                    continue;
                }

                if (!IsColumnWithinRange(range))
                {
                    range.Value = null;
                }

                if (IsExpectedColumn(worksheet, range, WBSCol))
                {
                    if (!_mvm.IsValidWBSFullName(range.Text))
                    {
                        range.Value = null;
                    }
                }
                else
                {
                    string colName = GetColumnName(worksheet, range);
                    if (IsNumericType(colName))
                    {
                        if (range.Value != null)
                        {
                            double value = 0.0;
                            if (!double.TryParse(range.Text, out value))
                            {
                                range.Value = null;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Editable means below the header and within the mapping columns. With an empty column
        /// dictionary, no cell qualifies.
        /// </summary>
        private bool IsEditableCell(SpreadsheetGear.Windows.Controls.WorkbookView wbv)
        {
            SpreadsheetGear.IRange activeCell = wbv.ActiveCell;
            if (IsTopRow(activeCell))
            {
                return false;
            }
            if (IsColumnWithinRange(activeCell))
            {
                return true;
            }
            return false;
        }

        private bool IsTopRow(SpreadsheetGear.IRange cell)
        {
            return cell.Row == 0;
        }

        private bool IsColumnWithinRange(SpreadsheetGear.IRange cell)
        {
            // With three columns, indexes 0 to 2 pass. With an empty dictionary, Count - 1 is -1,
            // so every column fails.
            return cell.Column <= _colDict.Count - 1;
        }

        private bool IsPositiveNumericValue(string value)
        {
            // Null or empty input counts as valid, which lets a numeric cell be cleared. Any other
            // text must parse as a double greater than zero.
            if (string.IsNullOrEmpty(value))
            {
                return true;
            }
            double num = 0;
            if (double.TryParse(value, out num))
            {
                if (num > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        private bool IsNumericType(string colName)
        {
            if (string.IsNullOrEmpty(colName))
            {
                return false;
            }
            // Only columns whose type is exactly double count as numeric. Unknown or empty names
            // return false.
            if (_colDict.ContainsKey(colName))
            { 
                if (_colDict[colName].Type == typeof(double))
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        private string GetCellRowReference(int row)
        {
            // Turns a zero-based row index into a whole-row A1 reference; row 4 gives "5:5".
            string temp = (row + 1).ToString();
            return temp + ":" + temp;
        }

        private bool IsExpectedColumn(SpreadsheetGear.IWorksheet worksheet, SpreadsheetGear.IRange cell, string expectedColName)
        {
            string colName = GetColumnName(worksheet, cell);
            if (colName == expectedColName)
            {
                return true;
            }
            return false;
        }

        private string GetColumnName(SpreadsheetGear.IWorksheet worksheet, SpreadsheetGear.IRange cell)
        {
            // A cell's column name is the text of row 0 in the same column.
            return worksheet.Cells[0, cell.Column].Text;
        }

        /// <summary>
        /// Handles both release orders: x is released while Ctrl is the only modifier held, or a
        /// Ctrl key is released while x is still down.
        /// </summary>
        private bool IsCtrlXPressed(Key key, Key x)
        {
            bool ctrlXPressed = false;
            if (key == x && Keyboard.Modifiers == ModifierKeys.Control)
            {
                ctrlXPressed = true;
            }
            else if (key == Key.LeftCtrl || key == Key.RightCtrl)
            {
                if (Keyboard.IsKeyDown(x))
                {
                    ctrlXPressed = true;
                }
            }
            return ctrlXPressed;
        }

        private bool ValidateWorksheet(SpreadsheetGear.IWorksheet worksheet)
        {
            Dictionary<Tuple<string, string, string, string>, List<int>> dupDict = new Dictionary<Tuple<string, string, string, string>, List<int>>();
            SpreadsheetGear.IRange usedRange = worksheet.UsedRange;
            // Data rows start at index 1 of the used range. Rows are keyed by cost object,
            // activity, resource and WBS, with null cells counting as empty strings, and rows with
            // all four cells empty are ignored. All four names must be in _colDict, or the indexer
            // throws.
            for (int i = 1; i < usedRange.RowCount; i++)
            {
                object costObject = usedRange[i, _colDict[CostObjectCol].Index].Value;
                object activity = usedRange[i, _colDict[ActivityCol].Index].Value;
                object resource = usedRange[i, _colDict[ResourceCol].Index].Value;
                object wbs = usedRange[i, _colDict[WBSCol].Index].Value;
                if (costObject == null && activity == null && resource == null &&  wbs == null)
                {
                    continue;
                }
                string costObjectStr = costObject == null ? string.Empty : costObject.ToString();
                string activityStr = activity == null ? string.Empty : activity.ToString();
                string resourceStr = resource == null ? string.Empty : resource.ToString();
                string wbsStr = wbs == null ? string.Empty : wbs.ToString();
                Tuple<string, string, string, string> key = new Tuple<string, string, string, string>(costObjectStr, activityStr, resourceStr, wbsStr);
                if (dupDict.ContainsKey(key))
                {
                    dupDict[key].Add(i);
                }
                else
                {
                    List<int> rows = new List<int>();
                    rows.Add(i);
                    dupDict.Add(key, rows);
                }
            }
            // Only the first group with two or more rows is reported. Example: rows 2 and 5
            // sharing all four values give RowIndexes [2, 5] and a message saying 2 times.
            var kv = dupDict.FirstOrDefault(x => x.Value.Count > 1);

            // When no group repeats, the default pair has a null Value, the sheet counts as valid,
            // and _validationResults is left unchanged.
            if (kv.Value == null)
            {
                return true;
            }
            _validationResults.Clear();
            _validationResults.RowIndexes.AddRange(kv.Value);
            _validationResults.ErrorMessage = string.Format("Duplicated rows are found! The same resource is mapped to the same mapping item {0} times.", _validationResults.RowIndexes.Count);
            return false;
        }
    }
}
