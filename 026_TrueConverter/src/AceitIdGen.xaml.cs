/*
 * Shows rows in a spreadsheet view so the user can edit them, and can fill each row's formula text
 * with that row's unique id. SetDataInGrid loads a rectangular object array whose row 0 holds
 * headers. GetData reads the sheet back into the same shape, and UpdateFormulas runs GetData,
 * edits the array, then pushes it back through SetDataInGrid. Callers load data before showing the
 * window modally, then read IsCancled to decide whether GetData's result counts. Sheet access is
 * wrapped in the view's GetLock and ReleaseLock pair.
 */
namespace TrueConverter
{
    using Microsoft.Win32;
    using System;
    using System.Data;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Media;
    /// <summary>
    /// Interaction logic for AceitIdGen.xaml
    /// </summary>
    public partial class AceitIdGen : Window
    {
        public AceitIdGen()
        {
            this.InitializeComponent();
            // Starts as cancelled, so closing the window any way other than the OK button reports
            // a cancel.
            this.IsCancled = true;
        }


        public bool IsCancled { get; private set; }

        /// <summary>
        /// Expects values[0, *] to be header names and rows 1 to rowCnt - 1 to be data; rowCnt
        /// counts the header row, so a rowCnt of 3 imports two data rows. Column names must be
        /// distinct, because DataTable rejects duplicate column names.
        /// </summary>
        public void SetDataInGrid(object[,] values, int rowCnt, int colCnt)
        {

            SpreadsheetGear.Windows.Controls.WorkbookView theView = null;
            
            theView = myGrid.FindName("UData") as SpreadsheetGear.Windows.Controls.WorkbookView;
            if(theView != null)
            {
                // Make a datatable so that we can import
                DataTable dt = new DataTable();

                // make headers
                for (int ci=0; ci < colCnt; ci++)
                {
                    dt.Columns.Add(values[0, ci].ToString());
                }

                for (int ri = 1; ri < rowCnt; ri++)
                {
                    DataRow dr = dt.NewRow();
                    for (int ci = 0; ci < colCnt; ci++)
                    {
                        // Null or empty cells are left unset, so the DataRow keeps DBNull there
                        // rather than an empty string.
                        if(values[ri,ci] != null && !String.IsNullOrEmpty(values[ri, ci].ToString()))
                        {
                            dr[ci] = values[ri, ci];
                        }
                    }
                    dt.Rows.Add(dr);

                }

                theView.GetLock();
                // The table is written from the top-left cell, so the header row lands in row 0,
                // where GetData expects it.
                theView.ActiveWorkbook.ActiveWorksheet.Cells[0, 0].CopyFromDataTable(dt, SpreadsheetGear.Data.SetDataFlags.None);
                theView.ReleaseLock();

            }
        }

        public Tuple<object[,], int, int> GetData()  // returns row count and col count
        {
            SpreadsheetGear.Windows.Controls.WorkbookView theView = null;
            theView = myGrid.FindName("UData") as SpreadsheetGear.Windows.Controls.WorkbookView;

            theView.GetLock();
            SpreadsheetGear.IWorksheet iSheet = theView.ActiveWorkbook.ActiveWorksheet;
            SpreadsheetGear.IRange ir = iSheet.Cells;

            // Finds the last row index before the first row whose column 0 is empty. For example,
            // with text in A1 to A4 and A5 blank, rr ends at 3; if A1 is blank, rr stays 0.
            int rr = 0;
            int rowCount = ir.RowCount;
            for (int r = 0; r < rowCount; r++)
            {
                if (iSheet.Cells[r, 0].Value == null || String.IsNullOrEmpty(iSheet.Cells[r, 0].Value.ToString()))
                {
                    break;
                }
                rr = r;
            }

            // Reads columns 0 through 8, nine columns in all, and rows 0 through rr. GetDataTable
            // takes row 0 as the column names, so dt holds rr data rows, and cell values come back
            // as formatted text rather than raw values.
            DataTable dt = iSheet.Cells[0, 0, rr, 8].GetDataTable(SpreadsheetGear.Data.GetDataFlags.FormattedText);

            int rowCnt = dt.Rows.Count+1;  // +1 for header
            int colCnt = dt.Columns.Count;

            object[,] newTable = new object[rowCnt, colCnt];

            // Put headers in first row
            for (int ci = 0; ci < dt.Columns.Count; ci++)
            {
                // Stores the DataColumn objects themselves rather than their names; UpdateFormulas
                // and SetDataInGrid read them through ToString.
                newTable[0, ci] = dt.Columns[ci];
            }

            for (int ri = 0; ri < dt.Rows.Count; ri++)
            {
                for (int ci = 0; ci < dt.Columns.Count; ci++)
                {
                    int row = ri + 1;  // first row is header
                    newTable[row, ci] = dt.Rows[ri][ci];
                }
            }

            theView.ReleaseLock();

            return new Tuple<object[,], int, int>(newTable, rowCnt, colCnt);
        }

        private void btn_OK_Click_1(object sender, RoutedEventArgs e)
        {
            // handles the OK button
            this.IsCancled = false;

            // now close
            this.Close();
        }

        /// <summary>
        /// Placeholder token in formula text, which UpdateFormulas replaces with the row's unique
        /// id.
        /// </summary>
        const string FRep = "[UniqueId]";
        /// <summary>
        /// Header texts used to skip a row that repeats the column headings.
        /// </summary>
        const string UniqueIdHeader = "Unique Id";
        const string FormulaHeader = "Formula";

        private void btn_update_Click(object sender, RoutedEventArgs e)
        {
            // Handles the Update button which causes the unique ids to be put
            // into the uniqueid portion of the formula attribute
            UpdateFormulas();
        }

        /// <summary>
        /// Reads column 3 as the unique id and column 4 as the formula. For example, a row with id
        /// X100 and formula Lookup([UniqueId]) becomes Lookup(X100). Rows with either cell empty,
        /// or matching the header texts, are skipped.
        /// </summary>
        void UpdateFormulas()
        {
            Tuple<object[,], int, int> theData = GetData();

            object[,] dt = theData.Item1;

            bool changed = false;
            // Starts at 1 because row 0 holds the headers.
            for (int r = 1;r < theData.Item2; r++)
            {
                if(dt[r,3] != null && !String.IsNullOrEmpty(dt[r,3].ToString()) &&
                    dt[r, 4] != null && !String.IsNullOrEmpty(dt[r, 4].ToString()))
                {
                    string sUI = dt[r,3].ToString();
                    string sFormula = dt[r,4].ToString();
                    if(sUI != UniqueIdHeader && sFormula != FormulaHeader)
                    {
                        // now see if I can replace
                        if(sFormula.Contains(FRep))
                        {
                            sFormula = sFormula.Replace(FRep, sUI);
                            dt[r, 4] = sFormula;
                            changed = true;
                        }

                    }

                    
                }
            }
            // The grid is rewritten only when at least one formula changed; the rewrite puts back
            // every cell as the formatted text GetData read.
            if(changed)
            {
                this.SetDataInGrid(dt, theData.Item2, theData.Item3);
            }
        }
    }
}
