using System;
using System.Collections.Generic;
using System.Data;
using SpreadsheetGear;
using SpreadsheetGear.Data;
using SpreadsheetGear.Utility;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// Reads a WBS from a workbook and writes the output tables to one.
    /// </summary>
    public class ExcelAccess
    {
        private IEMVLog log;

        public ExcelAccess(IEMVLog inLog)
        {
            log = inLog;
        }

        /// <summary>
        /// The WBS from the sheet named "WBS", or from the first sheet: the first row holds the
        /// headings, then one element a row with its id in the first column and its name in the
        /// second. Rows without an id are skipped. Keys are 1-based row order.
        /// </summary>
        public SortedDictionary<int, List<string>> GetWBS(string fileName)
        {
            SortedDictionary<int, List<string>> ret = new SortedDictionary<int, List<string>>();
            IWorkbook book = Factory.GetWorkbook(fileName);
            IWorksheet sheet = book.Worksheets[0];
            foreach (IWorksheet s in book.Worksheets)
                if (string.Compare(s.Name, TPProject.WBSText, true) == 0) { sheet = s; break; }

            DataTable dt = sheet.UsedRange.GetDataTable(GetDataFlags.None);
            int order = 1;
            foreach (DataRow row in dt.Rows)
            {
                if (dt.Columns.Count < 2) break;
                string id = row[0] == null ? string.Empty : row[0].ToString().Trim();
                if (id.Length == 0) continue;
                ret.Add(order++, new List<string> { id, row[1] == null ? string.Empty : row[1].ToString() });
            }
            if (log != null) log.AddMessage(string.Format("ExcelAccess.GetWBS: {0} elements from {1}", ret.Count, fileName));
            return ret;
        }

        /// <summary>
        /// One sheet a table, named by its key, in key order; saved as an Open XML workbook.
        /// </summary>
        public void PlayWithExcel(SortedDictionary<string, DataTable> tables, string fileName)
        {
            IWorkbook book = Factory.GetWorkbook();
            bool first = true;
            foreach (var kv in tables)
            {
                IWorksheet sheet = first ? book.ActiveWorksheet : book.Worksheets.Add();
                first = false;
                sheet.Name = kv.Key;
                WorksheetUtilityFunctions.CopyFromDataTable(sheet, kv.Value, SetDataFlags.None);
                sheet.UsedRange.Columns.AutoFit();
            }
            book.SaveAs(fileName, FileFormat.OpenXMLWorkbook);
        }
    }
}
