/*
 * Loads a DataTable into a workbook as its only worksheet. WorkbookFromDataTable deletes every
 * sheet except the active one, then FillWorksheet clears that sheet, names it after the table,
 * writes the table from A1 and formats it. FormatWorksheet applies text wrapping, a frozen top
 * row, an AutoFilter and column autofit, each chosen by its flag. LockTopRow scrolls to the
 * top-left corner and freezes the first row.
 */
using System.Collections.Generic;
using System.Data;
using SpreadsheetGear;
using SpreadsheetGear.Data;


namespace EMViewerTree
{
    public static class WorksheetMethods
    {
        public static void WorkbookFromDataTable(IWorkbook workbook, DataTable dt)
        {
            if (workbook == null)
            {
                return;
            }
            DeleteNonActiveWorksheets(workbook);
            FillWorksheet(workbook.ActiveWorksheet, dt);
        }

        public static void DeleteNonActiveWorksheets(IWorkbook workbook)
        {
            if (workbook == null)
            {
                return;
            }
            // Sheets are matched by name. They are collected first and deleted afterwards, so
            // removing them does not shift the indexes the loop is walking.
            IWorksheet sheet = workbook.ActiveWorksheet;
            List<IWorksheet> wsList = new List<IWorksheet>();
            for (int i = 0; i < workbook.Worksheets.Count; i++)
            {
                IWorksheet cursheet = workbook.Worksheets[i];
                if (cursheet.Name != sheet.Name)
                {
                    wsList.Add(cursheet);
                }
            }
            foreach (IWorksheet ws in wsList)
            {
                ws.Delete();
            }
        }

        public static void FillWorksheet(IWorksheet worksheet, DataTable dataTable)
        {
            // Cells are cleared before the null check, so a null or unnamed table leaves an empty
            // sheet that keeps its old name.
            worksheet.Cells.Clear();

            if (dataTable == null || string.IsNullOrEmpty(dataTable.TableName))
            {
                return;
            }
            worksheet.Name = dataTable.TableName;

            worksheet.Cells["A1"].CopyFromDataTable(dataTable, SetDataFlags.None);

            // Called with wrapping off, the top row frozen, an AutoFilter on and no autofit, so
            // columns keep their existing widths.
            FormatWorksheet(worksheet, false, true, true, false);
        }

        public static void FormatWorksheet(IWorksheet worksheet, bool wrapText, bool lockTopRow, bool autoFilter, bool columnAutoFit)
        {
            if (worksheet == null)
            {
                return;
            }

            // Wrap the text
            worksheet.UsedRange.WrapText = wrapText;

            if (lockTopRow)
            {
                LockTopRow(worksheet);
            }

            // An AutoFilter is added only when the sheet does not already have one.
            if (autoFilter && !worksheet.AutoFilterMode)
            {
                // Add an AutoFilter for the used data range.
                worksheet.UsedRange.AutoFilter();
            }

            if (columnAutoFit)
            {
                // Size the columns.
                worksheet.UsedRange.Columns.AutoFit();
            }
        }

        public static void LockTopRow(IWorksheet worksheet)
        {
            if (worksheet == null)
            {
                return;
            }

            // Scroll to Row 1 and set SplitRows = 1, so the top row will be locked in place.
            worksheet.WindowInfo.ScrollColumn = 0;
            worksheet.WindowInfo.SplitColumns = 0;
            worksheet.WindowInfo.ScrollRow = 0;
            worksheet.WindowInfo.SplitRows = 1;
            worksheet.WindowInfo.FreezePanes = true;
        }
    }
}
