using System;
using System.Collections.Generic;
using TrueViewerDomain;
using Excel = Microsoft.Office.Interop.Excel;

namespace TrueViewerLib
{
    /// <summary>
    /// Reads and writes the findings and chart workbooks through Excel.
    /// </summary>
    public class ExcelAccess
    {
        /// <summary>
        /// Saves the grid on the first sheet of a new workbook, row 0 in the first line.
        /// </summary>
        public void SaveFile(string fileName, ExcelData data)
        {
            Excel.Application app = new Excel.Application();
            try
            {
                Excel.Workbook wb = app.Workbooks.Add();
                PutOnSheet((Excel.Worksheet)wb.Worksheets[1], data);
                wb.SaveAs(fileName);
                wb.Close(false);
            }
            finally
            {
                app.Quit();
            }
        }

        /// <summary>
        /// The column headers of a findings template: the first line of its first sheet, up to the
        /// first empty cell.
        /// </summary>
        public List<string> GetFindingsHeaders(string templateFileName)
        {
            List<string> ret = new List<string>();
            Excel.Application app = new Excel.Application();
            try
            {
                Excel.Workbook wb = app.Workbooks.Open(templateFileName, ReadOnly: true);
                Excel.Worksheet ws = (Excel.Worksheet)wb.Worksheets[1];
                for (int col = 1; ; col++)
                {
                    string header = Convert.ToString(ws.Cells[1, col].Value2);
                    if (string.IsNullOrEmpty(header))
                    {
                        break;
                    }
                    ret.Add(header);
                }
                wb.Close(false);
            }
            finally
            {
                app.Quit();
            }
            return ret;
        }

        /// <summary>
        /// Writes the data of the two charts to two sheets named by their titles, in one workbook.
        /// </summary>
        public void CreateGraph(string fileName, ExcelData firstData, ExcelData secondData, string firstTitle, string secondTitle)
        {
            Excel.Application app = new Excel.Application();
            try
            {
                Excel.Workbook wb = app.Workbooks.Add();
                Excel.Worksheet first = (Excel.Worksheet)wb.Worksheets[1];
                first.Name = firstTitle;
                PutOnSheet(first, firstData);
                Excel.Worksheet second = (Excel.Worksheet)wb.Worksheets.Add(After: first);
                second.Name = secondTitle;
                PutOnSheet(second, secondData);
                wb.SaveAs(fileName);
                wb.Close(false);
            }
            finally
            {
                app.Quit();
            }
        }

        private static void PutOnSheet(Excel.Worksheet ws, ExcelData data)
        {
            if (data.RowCnt > 0 && data.ColCnt > 0)
            {
                ws.get_Range(ws.Cells[1, 1], ws.Cells[data.RowCnt, data.ColCnt]).Value2 = data.Data;
            }
        }
    }
}
