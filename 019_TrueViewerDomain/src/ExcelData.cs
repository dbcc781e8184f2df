using System;
using System.Collections.Generic;
using System.Linq;

namespace TrueViewerDomain
{
    /// <summary>
    /// A 0-based grid of cell values, as it goes to or comes from one worksheet. In the findings
    /// grids row 0 holds the column headers.
    /// </summary>
    public class ExcelData
    {
        public object[,] Data { get; set; }

        public int RowCnt { get { return Data.GetLength(0); } }
        public int ColCnt { get { return Data.GetLength(1); } }

        public ExcelData()
        {
            Data = new object[0, 0];
        }

        /// <summary>
        /// Starts an empty grid of the given size; earlier values are dropped.
        /// </summary>
        public void SetDataSize(int rows, int cols)
        {
            Data = new object[rows, cols];
        }

        public void SetCell(int row, int col, object value)
        {
            Data[row, col] = value;
        }

        public object GetCell(int row, int col)
        {
            return Data[row, col];
        }

        /// <summary>
        /// Makes this grid a copy of another one.
        /// </summary>
        public void FillFromExcelData(ExcelData source)
        {
            Data = (object[,])source.Data.Clone();
        }

        /// <summary>
        /// Inserts an empty column at index col; the columns from col on move one to the right.
        /// </summary>
        public void AddColumn(int col)
        {
            Rebuild(RowCnt, ColCnt + 1, c => c < col ? c : c + 1, Enumerable.Range(0, RowCnt), Enumerable.Range(0, ColCnt));
        }

        public void RemoveColumn(int col)
        {
            RemoveUnusedColumns(Enumerable.Range(0, ColCnt).Where(c => c != col).ToList());
        }

        /// <summary>
        /// Keeps only the columns listed (in their own order) and removes all others.
        /// </summary>
        public void RemoveUnusedColumns(List<int> usedColumns)
        {
            List<int> keep = Enumerable.Range(0, ColCnt).Where(usedColumns.Contains).ToList();
            Rebuild(RowCnt, keep.Count, c => keep.IndexOf(c), Enumerable.Range(0, RowCnt), keep);
        }

        /// <summary>
        /// Keeps only the rows listed (in their own order) and removes all others.
        /// </summary>
        public void PruneRows(List<int> rowsToKeep)
        {
            List<int> keep = Enumerable.Range(0, RowCnt).Where(rowsToKeep.Contains).ToList();
            object[,] old = Data;
            Data = new object[keep.Count, old.GetLength(1)];
            for (int r = 0; r < keep.Count; r++)
            {
                for (int c = 0; c < ColCnt; c++)
                {
                    Data[r, c] = old[keep[r], c];
                }
            }
        }

        /// <summary>
        /// Adds the columns of another grid of the same rows to the right of this one, leaving out
        /// its first firstCol columns (the row identity this grid already holds). A missing grid
        /// adds nothing.
        /// </summary>
        public void AppendEData(ExcelData other, int firstCol)
        {
            if (other == null)
            {
                return;
            }
            int oldCols = ColCnt;
            int added = Math.Max(0, other.ColCnt - firstCol);
            Rebuild(RowCnt, oldCols + added, c => c, Enumerable.Range(0, RowCnt), Enumerable.Range(0, oldCols));
            for (int r = 0; r < Math.Min(RowCnt, other.RowCnt); r++)
            {
                for (int c = 0; c < added; c++)
                {
                    Data[r, oldCols + c] = other.Data[r, firstCol + c];
                }
            }
        }

        /// <summary>
        /// Puts the data rows of another grid below this one's. Columns are matched by their
        /// header in row 0; a header this grid lacks becomes a new column on the right. Into an
        /// empty grid the other one is copied whole, headers included.
        /// </summary>
        public void MergeTwoGrids(ExcelData other)
        {
            if (other == null || other.RowCnt == 0)
            {
                return;
            }
            if (RowCnt == 0)
            {
                FillFromExcelData(other);
                return;
            }

            List<string> headers = Enumerable.Range(0, ColCnt).Select(c => Convert.ToString(Data[0, c])).ToList();
            int[] target = new int[other.ColCnt];
            for (int c = 0; c < other.ColCnt; c++)
            {
                string header = Convert.ToString(other.Data[0, c]);
                int at = -1;
                for (int i = 0; i < headers.Count && at < 0; i++)
                {
                    if (headers[i] == header && !target.Take(c).Contains(i))
                    {
                        at = i;
                    }
                }
                if (at < 0)
                {
                    headers.Add(header);
                    at = headers.Count - 1;
                }
                target[c] = at;
            }

            int oldRows = RowCnt;
            Rebuild(oldRows + other.RowCnt - 1, headers.Count, c => c, Enumerable.Range(0, oldRows), Enumerable.Range(0, ColCnt));
            for (int c = 0; c < other.ColCnt; c++)
            {
                Data[0, target[c]] = headers[target[c]];
                for (int r = 1; r < other.RowCnt; r++)
                {
                    Data[oldRows + r - 1, target[c]] = other.Data[r, c];
                }
            }
        }

        /// <summary>
        /// One column as a grid of RowCnt rows and one column.
        /// </summary>
        public object[,] GetSingleColumnArray(int col)
        {
            object[,] ret = new object[RowCnt, 1];
            for (int r = 0; r < RowCnt; r++)
            {
                ret[r, 0] = Data[r, col];
            }
            return ret;
        }

        /// <summary>
        /// One row as a grid of one row and ColCnt columns.
        /// </summary>
        public object[,] GetSingleRowArray(int row)
        {
            object[,] ret = new object[1, ColCnt];
            for (int c = 0; c < ColCnt; c++)
            {
                ret[0, c] = Data[row, c];
            }
            return ret;
        }

        /// <summary>
        /// A new grid of the given size holding the listed old cells, each at the column that
        /// newCol gives.
        /// </summary>
        private void Rebuild(int rows, int cols, Func<int, int> newCol, IEnumerable<int> oldRows, IEnumerable<int> oldCols)
        {
            object[,] old = Data;
            Data = new object[rows, cols];
            foreach (int r in oldRows)
            {
                foreach (int c in oldCols)
                {
                    Data[r, newCol(c)] = old[r, c];
                }
            }
        }
    }
}
