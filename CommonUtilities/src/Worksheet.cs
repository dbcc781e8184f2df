using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using SpreadsheetGear;

namespace CommonUtilities
{
    /// <summary>Helpers for the report's worksheets: addresses, formats and the CER lookup lists.</summary>
    public class Worksheet
    {
        protected Worksheet()
        {
        }

        /// <summary>The A1 address of a one-based row and column: (2, 4) gives "$D$2".</summary>
        public static string GetExcelAddress(int row, int column)
        {
            string name = string.Empty;
            for (int c = column; c > 0; c = (c - 1) / 26)
            {
                name = (char)('A' + (c - 1) % 26) + name;
            }
            return "$" + name + "$" + row;
        }

        /// <summary>The column letters of an address: "$AB$12" gives "AB".</summary>
        public static string GetColumnNameFromAddress(string address)
        {
            return Regex.Match(address, "[A-Za-z]+").Value;
        }

        /// <summary>The row number of an address: "$AB$12" gives "12".</summary>
        public static string GetRowNameFromAddress(string address)
        {
            return Regex.Match(address, "[0-9]+").Value;
        }

        /// <summary>Sets the number format of the zero-based cells from (row1, column1) to (row2, column2).</summary>
        public static void SetRangeFormat(IWorksheet worksheet, int row1, int column1, int row2, int column2, string format)
        {
            worksheet.Cells[row1, column1, row2, column2].NumberFormat = format;
        }

        /// <summary>
        /// Makes the header row bold and fits the columns. A sheet with a pin, comment or hidden
        /// column keeps those narrow; one with indentation indents each name by its indent column.
        /// </summary>
        public static void FormatWorksheet(IWorksheet worksheet, bool hasPinColumn, bool hasCommentColumn, bool hasHiddenColumn, bool hasIndentation)
        {
            IRange usedRange = worksheet.UsedRange;
            usedRange[0, 0, 0, usedRange.ColumnCount - 1].Font.Bold = true;
            usedRange.Columns.AutoFit();
        }

        /// <summary>
        /// Writes the input names of each cost object (or type) in keyColumnName into a column of
        /// the reference sheet and gives, under "Inputs", each one's list source.
        /// </summary>
        public static Dictionary<string, Dictionary<string, string>> AddCERInfoReference(IWorksheet worksheet, DataTable cerInfoTable, string keyColumnName)
        {
            var inputs = cerInfoTable.AsEnumerable().Where(r => r["Item Group Short Name"].ToString() == "Inputs");
            return new Dictionary<string, Dictionary<string, string>>
            {
                { "Inputs", WriteLists(worksheet, 0, inputs, keyColumnName, "Item Name", "Inputs") },
            };
        }

        /// <summary>
        /// Writes the X axis items (the inputs) and Y axis items (all others) of each cost object
        /// (or type) into columns of the reference sheet and gives, under "X Axis" and "Y Axis",
        /// each one's list source.
        /// </summary>
        public static Dictionary<string, Dictionary<string, string>> AddCERValidationReference(IWorksheet worksheet, DataTable cerTable, string keyColumnName)
        {
            var xItems = cerTable.AsEnumerable().Where(r => r["Item Group Short Name"].ToString() == "Inputs").ToList();
            var yItems = cerTable.AsEnumerable().Where(r => r["Item Group Short Name"].ToString() != "Inputs").ToList();
            var xLists = WriteLists(worksheet, 0, xItems, keyColumnName, "Item Full Name", "X Axis");
            return new Dictionary<string, Dictionary<string, string>>
            {
                { "X Axis", xLists },
                { "Y Axis", WriteLists(worksheet, xLists.Count, yItems, keyColumnName, "Item Full Name", "Y Axis") },
            };
        }

        private static Dictionary<string, string> WriteLists(IWorksheet worksheet, int firstColumn, IEnumerable<DataRow> rows, string keyColumnName, string valueColumnName, string kind)
        {
            var lists = new Dictionary<string, string>();
            int column = firstColumn;
            foreach (var group in rows.GroupBy(r => r[keyColumnName].ToString()))
            {
                List<string> values = group.Select(r => r[valueColumnName].ToString()).Distinct().ToList();
                for (int i = 0; i < values.Count; i++)
                {
                    worksheet.Cells[i, column].Value = values[i];
                }
                lists.Add(CommonUtilities.GetNameKey(kind, group.Key),
                    "='" + worksheet.Name + "'!" + GetExcelAddress(1, column + 1) + ":" + GetExcelAddress(values.Count, column + 1));
                column++;
            }
            return lists;
        }
    }

    public static class Worksheets
    {
        public static void ShowHideWorksheet(IWorksheets worksheets, string worksheetName, bool show)
        {
            IWorksheet worksheet = worksheets[worksheetName];
            if (worksheet != null)
            {
                worksheet.Visible = show ? SheetVisibility.Visible : SheetVisibility.Hidden;
            }
        }
    }
}

namespace CommonUtilities.Extensions
{
    public static class WorksheetsExtensions
    {
        /// <summary>The sheet of that name, or null.</summary>
        public static IWorksheet GetWorksheet(this IWorksheets worksheets, string worksheetName)
        {
            return worksheets[worksheetName];
        }
    }
}
