// Stand-in for SpreadsheetGear's utility helpers (SpreadsheetGear.Utility).
using System.Data;
using SpreadsheetGear.Data;

namespace SpreadsheetGear.Utility
{
    public static class WorksheetUtilityFunctions
    {
        /// <summary>Writes the table into the worksheet from cell A1.</summary>
        public static void CopyFromDataTable(IWorksheet worksheet, DataTable dataTable, SetDataFlags flags)
        {
            worksheet.Cells["A1"].CopyFromDataTable(dataTable, flags);
        }
    }
}

namespace SpreadsheetGear.Drawing
{
    // The callers import this namespace; they use none of its types.
    internal static class NamespaceMarker { }
}
