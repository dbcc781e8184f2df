// Stand-in for SpreadsheetGear's WinForms WorkbookView (SpreadsheetGear.Windows.Forms): a grid that shows the active
// worksheet of its workbook and raises CellBeginEdit and CellEndEdit as the user edits a cell.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace SpreadsheetGear.Windows.Forms
{
    public class CellBeginEditEventArgs : CancelEventArgs { }
    public delegate void CellBeginEditEventHandler(object sender, CellBeginEditEventArgs e);

    public class CellEndEditEventArgs : CancelEventArgs
    {
        public CellEndEditEventArgs(IRange activeCell, string entry) { ActiveCell = activeCell; Entry = entry; }
        public IRange ActiveCell { get; private set; }
        public string Entry { get; set; }
    }
    public delegate void CellEndEditEventHandler(object sender, CellEndEditEventArgs e);

    public class WorkbookView : UserControl
    {
        private readonly DataGridView _grid = new DataGridView();
        private readonly WorkbookSet _set = new WorkbookSet();
        private int _locks;

        public event CellBeginEditEventHandler CellBeginEdit;
        public event CellEndEditEventHandler CellEndEdit;

        public WorkbookView()
        {
            _grid.Dock = DockStyle.Fill;
            _grid.VirtualMode = true;
            _grid.AllowUserToAddRows = false;
            _grid.AllowUserToDeleteRows = false;
            _grid.AllowUserToResizeRows = false;
            _grid.RowHeadersWidth = 60;
            _grid.CellValueNeeded += (s, e) => e.Value = CellAt(e.RowIndex, e.ColumnIndex).Text;
            _grid.CellFormatting += OnGridCellFormatting;
            _grid.RowPostPaint += (s, e) => TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString(), _grid.Font,
                new Rectangle(e.RowBounds.Left, e.RowBounds.Top, _grid.RowHeadersWidth, e.RowBounds.Height), SystemColors.ControlText);
            _grid.CellBeginEdit += OnGridCellBeginEdit;
            _grid.CellValuePushed += OnGridCellValuePushed;
            Controls.Add(_grid);
            _set.Add();
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IWorkbook ActiveWorkbook { get { return _set.ActiveWorkbook; } set { _set.ActiveWorkbook = value; Refresh(); } }
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IWorksheet ActiveWorksheet { get { return ActiveWorkbook.ActiveWorksheet; } set { value.Select(); Refresh(); } }
        public IWorkbookSet ActiveWorkbookSet { get { return _set; } }
        public object FormulaBar { get; set; }
        public string WorkbookSetState { get; set; }

        private IRange CellAt(int row, int col) { return ActiveWorksheet.Cells[row, col]; }

        public IRange ActiveCell
        {
            get { var c = _grid.CurrentCell; return c == null ? ActiveWorksheet.Cells[0, 0] : CellAt(c.RowIndex, c.ColumnIndex); }
        }

        public IRange RangeSelection
        {
            get
            {
                var cells = _grid.SelectedCells.Cast<DataGridViewCell>().ToList();
                if (cells.Count == 0) return ActiveCell;
                // A selection that is not one rectangle becomes its bounding rectangle (B2 and D5
                // give B2:D5), where SpreadsheetGear keeps each area of the selection.
                return ActiveWorksheet.Cells[cells.Min(c => c.RowIndex), cells.Min(c => c.ColumnIndex), cells.Max(c => c.RowIndex), cells.Max(c => c.ColumnIndex)];
            }
        }

        /// <summary>Holds the view still while the caller changes its workbook; the last release redraws it.</summary>
        public void GetLock() { _locks++; }
        /// <summary>
        /// Here the count only holds back Refresh and takes no lock on the workbook set, unlike
        /// SpreadsheetGear, whose GetLock and ReleaseLock lock the view's workbook set for use
        /// across threads.
        /// </summary>
        public void ReleaseLock() { if (_locks > 0 && --_locks == 0) Refresh(); }

        /// <summary>Lays the grid out over the used range of the active sheet, with a margin to type into.</summary>
        public override void Refresh()
        {
            if (_locks > 0 || ActiveWorkbook == null || ActiveWorksheet == null) return;
            var used = ActiveWorksheet.UsedRange;
            var sheet = (Worksheet)ActiveWorksheet;
            // Only the used range plus 5 more columns and 20 more rows is laid out, while
            // SpreadsheetGear's view scrolls over the whole sheet. For example, a used range of
            // A1:C10 (row 0, column 0, 3 columns, 10 rows) gives 8 columns and 30 rows.
            int cols = used.Column + used.ColumnCount + 5, rows = used.Row + used.RowCount + 20;
            _grid.ColumnCount = cols;
            for (int c = 0; c < cols; c++)
            {
                var column = _grid.Columns[c];
                column.HeaderText = SpreadsheetGear.CellRange.ColumnName(c);
                column.SortMode = DataGridViewColumnSortMode.NotSortable;
                column.Visible = !sheet.HiddenColumns.Contains(c);
                column.Width = (int)(CellAt(0, c).ColumnWidth * 7 + 5);
            }
            _grid.RowCount = 0;
            _grid.RowCount = rows;
            foreach (int r in sheet.HiddenRows.Where(r => r < rows)) _grid.Rows[r].Visible = false;
            _grid.Invalidate();
            base.Refresh();
        }

        /// <summary>Shows each cell's font style, font colour and fill.</summary>
        private void OnGridCellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            var cell = ((Worksheet)ActiveWorksheet).GetCell(e.RowIndex, e.ColumnIndex, false);
            if (cell == null) return;
            var style = (cell.Bold ? FontStyle.Bold : FontStyle.Regular) | (cell.Italic ? FontStyle.Italic : FontStyle.Regular);
            if (style != FontStyle.Regular) e.CellStyle.Font = new Font(_grid.Font, style);
            e.CellStyle.ForeColor = System.Drawing.Color.FromArgb(cell.FontColor.ToArgb());
            if (cell.InteriorColor.A > 0) e.CellStyle.BackColor = System.Drawing.Color.FromArgb(cell.InteriorColor.ToArgb());
        }

        private void OnGridCellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            var cell = CellAt(e.RowIndex, e.ColumnIndex);
            var args = new CellBeginEditEventArgs { Cancel = ActiveWorksheet.ProtectContents && cell.Locked };
            if (!args.Cancel && CellBeginEdit != null) CellBeginEdit(this, args);
            e.Cancel = args.Cancel;
        }

        private void OnGridCellValuePushed(object sender, DataGridViewCellValueEventArgs e)
        {
            var cell = CellAt(e.RowIndex, e.ColumnIndex);
            var args = new CellEndEditEventArgs(cell, Convert.ToString(e.Value));
            if (CellEndEdit != null) CellEndEdit(this, args);
            if (!args.Cancel) cell.Entry = args.Entry;
            _grid.InvalidateRow(e.RowIndex);
        }
    }
}
