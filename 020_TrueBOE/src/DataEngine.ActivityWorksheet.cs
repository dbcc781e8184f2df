//DataEngine.cs

using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using CommonUtilities;
using Microsoft.Win32;
using Newtonsoft.Json;
using SpreadsheetGear;
using TrueBOE.Model;
using Trendline;
using Xceed.Wpf.Toolkit;
using static TrueBOE.Model.Global;
using Image = System.Drawing.Image;
using MessageBox = System.Windows.MessageBox;

namespace TrueBOE
{
    public partial class DataEngine
    {
        #region ----------------Add Activity Worksheet--------------

        /// <summary>
        /// Builds a per-activity worksheet in the report workbook whose figures are mostly SUM
        /// formulas pointing back at the main data worksheet, so they recalculate when that sheet
        /// changes. AddActivityWorksheet lays out a label block, a header with two columns per year
        /// (hours, cost) and a closing total pair, then one block per resource type with a row per
        /// resource and a subtotal row, then a block of burdening rows and a grand total row.
        /// AddBurdeningCost and AddTotalColumns each fill one row and depend on the year-to-column
        /// map that AddActivityWorksheet builds before calling them. AddSensitivityData then
        /// appends input and equation rows below the rest. Cells[row, col] indexes are zero-based
        /// while formula text uses A1 addresses, so a row index gains one when it becomes an
        /// address.
        /// </summary>
        private void AddActivityWorksheet(Dictionary<Tuple<ResourceType, string, int>, StartEndRow> actByYearDict, ActivityReport activityReport)
        {
            // Returns without adding a sheet when there is no resource data or no main data
            // worksheet to reference.
            if (actByYearDict == null) return;
            IWorksheet mainDataWorksheet = _reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
            if (mainDataWorksheet == null) return;

            // Column letters on the main data sheet; formulas below join them with row numbers,
            // e.g. H with rows 5 and 9 gives H5:H9.
            string hourColumn = _reportDataSource.MainDataColumnAddressDict[NameDefinition.Hours].Name;
            string costColumn = _reportDataSource.MainDataColumnAddressDict[NameDefinition.Cost].Name;
            string dirCostColumn = _reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name;

            IWorksheet ws = _reportDataSource.Workbook.Worksheets.Add();
            ws.Name = activityReport.ActivityId;

            // Only the labels of this header block are written here; the cells beside them are
            // left empty.
            ws.Cells["A1"].Value = NameDefinition.Proposal + ":";
            ws.Cells["C1"].Value = NameDefinition.ProposalNumber + ":";
            ws.Cells["A2"].Value = NameDefinition.RFQRef + ":";
            ws.Cells["C2"].Value = NameDefinition.Date + ":";
            ws.Cells["A3"].Value = NameDefinition.ProposalManager + ":";
            ws.Cells["C3"].Value = NameDefinition.Time + ":";
            ws.Cells["A4"].Value = NameDefinition.RateTables + ":";
            ws.Cells["C4"].Value = NameDefinition.Page + ":";

            ws.Cells["A6"].Value = NameDefinition.CostObjectName ?? "";
            ws.Cells["B6"].Value = activityReport.CostObjectName;
            ws.Cells["A7"].Value = NameDefinition.ActivityName;
            ws.Cells["B7"].Value = activityReport.ActivityName;
            ws.Cells["A8"].Value = NameDefinition.ActivityDescription;
            ws.Cells["B8"].Value = activityReport.ActivityDescription;

            ws.Cells["B10"].Value = NameDefinition.FullDisclosure;
            ws.Cells["C10"].Value = NameDefinition.PeriodOfPerformance + ":";
            ws.Cells["C11"].Value = NameDefinition.FiscalYear + ":";
            ws.Cells["A12"].Value = NameDefinition.ActivityID + ":" + activityReport.ActivityId;

            int startYear = activityReport.StartPeriod.Year;
            int endYear = activityReport.EndPeriod.Year;
            // Index 12 is sheet row 13, just below the activity ID written to A12. Example: an
            // activity from 2023 to 2025 gets hours/cost pairs in B:C, D:E and F:G, and the total
            // pair in H:I.
            int rowIdx = 12;
            int colIdx = 1;
            // Maps each year to its hours column, with cost in the next column; every later row
            // reads its columns from this map.
            Dictionary<int, int> yearColumnIndexDict = new Dictionary<int, int>();                        

            for (int year = startYear; year <= endYear; year++)
            {
                yearColumnIndexDict.Add(year, colIdx);
                ws.Cells[rowIdx, colIdx].Value = year;
                ws.Cells[rowIdx, colIdx].Font.Bold = true;
                ws.Cells[rowIdx, colIdx].HorizontalAlignment = HAlign.Center;
                // The year label is merged across both columns of its pair.
                ws.Range[rowIdx, colIdx, rowIdx, colIdx + 1].Merge();
                colIdx = colIdx + 2;
            }

            // The total pair sits two columns after the last year's hours column, the same spot
            // AddTotalColumns computes as yearIndexDict[endYear] + 2.
            ws.Cells[rowIdx, colIdx].Value = NameDefinition.Total;
            ws.Range[rowIdx, colIdx, rowIdx, colIdx + 1].Merge();
            ws.Cells[rowIdx, colIdx].Font.Bold = true;
            ws.Cells[rowIdx, colIdx].HorizontalAlignment = HAlign.Center;
            colIdx = colIdx + 2;

            rowIdx += 1;
            // Column 0 holds row labels, so the sub-header starts there and the pairs start at
            // column 1.
            colIdx = 0;
            ws.Cells[rowIdx, colIdx].Value = NameDefinition.Resource + " - " + (NameDefinition.Description);
            colIdx++;
            for (int year = startYear; year <= endYear; year++)
            {
                ws.Cells[rowIdx, colIdx].Value = NameDefinition.HrsUnits;
                ws.Cells[rowIdx, colIdx].HorizontalAlignment = HAlign.Center;
                ws.Cells[rowIdx, colIdx + 1].Value = NameDefinition.Cost;
                ws.Cells[rowIdx, colIdx + 1].HorizontalAlignment = HAlign.Right;
                colIdx = colIdx + 2;
            }

            ws.Cells[rowIdx, colIdx].Value = NameDefinition.HrsUnits;
            ws.Cells[rowIdx, colIdx].HorizontalAlignment = HAlign.Center;
            ws.Cells[rowIdx, colIdx + 1].Value = NameDefinition.Cost;
            ws.Cells[rowIdx, colIdx + 1].HorizontalAlignment = HAlign.Right;
            colIdx = colIdx + 2;
            rowIdx++;

            // Collects the zero-based indexes of each resource-type subtotal row and of the
            // burdening total row, which the grand total sums.
            List<int> totalCostRows = new List<int>();

            // Groups entries by resource type, each group keeping the dictionary's enumeration
            // order; each group becomes a bold header row, one row per resource and a subtotal
            // row.
            foreach (var group in actByYearDict.ToLookup(r => r.Key.Item1))
            {
                ws.Cells[rowIdx, 0].Value = group.Key.ToString();
                ws.Cells[rowIdx, 0].Font.Bold = true;

                // Zero-based index of the group's first resource row, one below the header.
                int startTotalRow = rowIdx + 1;

                List<string> addedResourceList = new List<string>();

                foreach (var kvp in group)
                {
                    string resourceName = kvp.Key.Item2;
                    int year = kvp.Key.Item3;
                    // The first entry of a group opens the first resource row.
                    if (addedResourceList.Count == 0)
                    {
                        addedResourceList.Add(resourceName);
                        rowIdx++;
                        ws.Cells[rowIdx, 0].Value = resourceName;
                    }

                    // A name not yet seen closes the current row with its totals and opens a new
                    // one; an entry whose name is already listed is written to the current row, so
                    // a resource's years share one row when its entries arrive together.
                    if (!addedResourceList.Contains(resourceName))
                    {
                        AddTotalColumns(ws, rowIdx, activityReport, yearColumnIndexDict);
                        addedResourceList.Add(resourceName);
                        rowIdx++;
                        ws.Cells[rowIdx, 0].Value = resourceName;
                    }

                    StartEndRow startEndRow = kvp.Value;

                    List<string> hrsAddressList = new List<string>();
                    List<string> costAddressList = new List<string>();

                    // Direct resources take cost from the direct cost column; every other type
                    // uses the cost column.
                    string costColumnName = costColumn;
                    if (group.Key == ResourceType.Direct)
                        costColumnName = dirCostColumn;

                    // StartEndRow values are used as A1 row numbers on the main data sheet, giving
                    // e.g. 'Main'!H5:H9.
                    string hrsAddress = string.Format("'{0}'!{1}{2}:{3}{4}", mainDataWorksheet.Name,
                        hourColumn, startEndRow.StartRow, hourColumn, startEndRow.EndRow);
                    hrsAddressList.Add(hrsAddress);

                    string costAddress = string.Format("'{0}'!{1}{2}:{3}{4}", mainDataWorksheet.Name,
                        costColumnName, startEndRow.StartRow, costColumnName, startEndRow.EndRow);
                    costAddressList.Add(costAddress);

                    // Each list holds one range here, so each SUM has a single argument.
                    string total_HrsAddress = string.Join(",", hrsAddressList);
                    string total_Hrs = "=SUM(" + total_HrsAddress + ")";

                    string total_CostAddress = string.Join(",", costAddressList);
                    string total_Cost = "=SUM(" + total_CostAddress + ")";

                    // A year outside the activity's start to end range is not in the map, and the
                    // lookup throws KeyNotFoundException.
                    int column = yearColumnIndexDict[year];
                    ws.Cells[rowIdx, column].Value = total_Hrs;
                    ws.Cells[rowIdx, column].HorizontalAlignment = HAlign.Right;
                    ws.Cells[rowIdx, column + 1].Value = total_Cost;
                    ws.Cells[rowIdx, column + 1].NumberFormat = Model.Global.CurrencyFormat;
                    ws.Cells[rowIdx, column + 1].HorizontalAlignment = HAlign.Right;
                }

                // Totals for the group's last resource row, which the loop above never closes.
                AddTotalColumns(ws, rowIdx, activityReport, yearColumnIndexDict);

                rowIdx++;
                ws.Cells[rowIdx, 0].Value = " " + NameDefinition.Total + " " + group.Key.ToString();

                // Converts the first resource row to an A1 number, while rowIdx used as an A1
                // number already points at the last resource row. Example: resources at indexes 15
                // to 17 and the subtotal at 18 give SUM(B16:B18).
                int sumStartRow = startTotalRow + 1;

                for (int year = startYear; year <= endYear; year++)
                {
                    int column = yearColumnIndexDict[year];
                    string colName = Worksheet.GetColumnNameFromAddress(ws.Cells[rowIdx, column].Address);
                    ws.Cells[rowIdx, column].Value = string.Format("=SUM({0}{1}:{2}{3})",
                        colName, sumStartRow, colName, rowIdx);
                    ws.Cells[rowIdx, column].HorizontalAlignment = HAlign.Right;

                    int column1 = column + 1;
                    string colName1 = Worksheet.GetColumnNameFromAddress(ws.Cells[rowIdx, column1].Address);
                    ws.Cells[rowIdx, column1].Value = string.Format("=SUM({0}{1}:{2}{3})",
                        colName1, sumStartRow, colName1, rowIdx);
                    ws.Cells[rowIdx, column1].NumberFormat = Model.Global.CurrencyFormat;
                    ws.Cells[rowIdx, column1].HorizontalAlignment = HAlign.Right;
                }

                // The subtotal's own total pair sums the total pairs of the resource rows above
                // it.
                int hrsTotalColumn = yearColumnIndexDict[endYear] + 2;
                int costTotalColumn = hrsTotalColumn + 1;

                string hrsTotalColumnName = Worksheet.GetColumnNameFromAddress(ws.Cells[rowIdx, hrsTotalColumn].Address);
                ws.Cells[rowIdx, hrsTotalColumn].Value = string.Format("=SUM({0}{1}:{2}{3})",
                        hrsTotalColumnName, sumStartRow, hrsTotalColumnName, rowIdx);
                ws.Cells[rowIdx, hrsTotalColumn].HorizontalAlignment = HAlign.Right;

                string costTotalColumnName = Worksheet.GetColumnNameFromAddress(ws.Cells[rowIdx, costTotalColumn].Address);
                ws.Cells[rowIdx, costTotalColumn].Value = string.Format("=SUM({0}{1}:{2}{3})",
                    costTotalColumnName, sumStartRow, costTotalColumnName, rowIdx);
                ws.Cells[rowIdx, costTotalColumn].NumberFormat = Model.Global.CurrencyFormat;
                ws.Cells[rowIdx, costTotalColumn].HorizontalAlignment = HAlign.Right;

                totalCostRows.Add(rowIdx);

                rowIdx++;
            }


            Dictionary<int, List<int>> actRowsByYearDict = new Dictionary<int, List<int>>();
            for (int year = startYear; year <= endYear; year++)
            {
                // Scans the whole MainDataTable once per year for rows of this activity in that
                // year.
                var mainDataRows = _reportDataSource.MainDataTable.AsEnumerable()
                    .Where(r => r.Field<string>(NameDefinition.ActivityID) == activityReport.ActivityId
                    && r.Field<DateTime>(NameDefinition.Period).Year == year);

                if (mainDataRows.Any())
                {
                    List<int> sheetRowNumbers = new List<int>();
                    foreach (var r in mainDataRows)
                    {
                        // Table index plus 2 assumes the main data sheet has one header row and
                        // then the table rows in the same order, so table row 0 is sheet row 2.
                        sheetRowNumbers.Add(_reportDataSource.MainDataTable.Rows.IndexOf(r) + 2);
                    }
                    // Years with no rows are left out, and AddBurdeningCost leaves those years'
                    // cells empty.
                    actRowsByYearDict.Add(year, sheetRowNumbers);
                }
            }

            ws.Cells[rowIdx, 0].Value = NameDefinition.BurdeningCosts ?? "";
            ws.Cells[rowIdx, 0].Font.Bold = true;
            rowIdx++;

            // The seven burden rows are written one after another; the fringe and fee/profit
            // indexes bound the range the burdening total sums, so any new burden row must fall
            // between them.
            int fringeCostRowIdx = rowIdx;
            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.FringeCost);
            rowIdx++;

            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.OverheadCost);
            rowIdx++;

            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.OvertimeCost);
            rowIdx++;

            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.MaterialBurdenCost);
            rowIdx++;

            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.GA);
            rowIdx++;

            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.COM);
            rowIdx++;

            int profitFeeRowIdx = rowIdx;
            AddBurdeningCost(ws, activityReport, actRowsByYearDict, yearColumnIndexDict, rowIdx,
                mainDataWorksheet.Name, NameDefinition.FeeOrProfit);
            rowIdx++;

            // The burdening total joins the subtotals in the grand total.
            totalCostRows.Add(rowIdx);
            ws.Cells[rowIdx, 0].Value = NameDefinition.Total + " " + NameDefinition.BurdeningCosts;
            for (int year = startYear; year <= endYear; year++)
            {
                int costColIndex = yearColumnIndexDict[year] + 1;
                string costColumnName = Worksheet.GetColumnNameFromAddress(ws.Cells[rowIdx, costColIndex].Address);
                // Example: fringe at index 30 and fee/profit at 36 give =SUM(C31:C37) in each
                // year's cost column; hours cells stay empty.
                ws.Cells[rowIdx, costColIndex].Value = string.Format("=SUM({0}{1}:{2}{3})", costColumnName, fringeCostRowIdx + 1,
                    costColumnName, profitFeeRowIdx + 1);
                ws.Cells[rowIdx, costColIndex].NumberFormat = Model.Global.CurrencyFormat;
                ws.Cells[rowIdx, costColIndex].HorizontalAlignment = HAlign.Right;
            }
            // The hours cells on this row are empty, so its hours total evaluates to 0.
            AddTotalColumns(ws, rowIdx, activityReport, yearColumnIndexDict);

            rowIdx++;
            ws.Cells[rowIdx, 0].Value = NameDefinition.TotalCost ?? "";
            ws.Cells[rowIdx, 0].Font.Bold = true;

            for (int year = startYear; year <= endYear; year++)
            {
                int costColIndex = yearColumnIndexDict[year] + 1;
                string costColumnName = Worksheet.GetColumnNameFromAddress(ws.Cells[rowIdx, costColIndex].Address);

                List<string> costAddressList = new List<string>();
                // Example: subtotals at indexes 18 and 25 and the burdening total at 38 give
                // =SUM(C19,C26,C39) in column C.
                foreach (int row in totalCostRows)
                {
                    costAddressList.Add(string.Format("{0}{1}", costColumnName, row + 1));
                }
                string costAddress = string.Join(",", costAddressList);

                ws.Cells[rowIdx, costColIndex].Value = "=SUM(" + costAddress + ")";
                ws.Cells[rowIdx, costColIndex].NumberFormat = Model.Global.CurrencyFormat;
                ws.Cells[rowIdx, costColIndex].HorizontalAlignment = HAlign.Right;
            }
            AddTotalColumns(ws, rowIdx, activityReport, yearColumnIndexDict);

            rowIdx++;
            // Sensitivity rows go below the used range, so this call has to come after all report
            // rows are written.
            AddSensitivityData(mainDataWorksheet, ws, activityReport);
        }

        /// <summary>
        /// Fills one burden row: the label in column 0, for each year with main data rows a SUM of
        /// that burden column's cells in those rows, and then the row's total pair.
        /// </summary>
        private void AddBurdeningCost(IWorksheet ws, ActivityReport activityReport,
            Dictionary<int, List<int>> actRowsByYearDict, Dictionary<int, int> yearIndexDict,
            int row, string mainWorksheetName, string burdenName)
        {
            int startYear = activityReport.StartPeriod.Year;
            int endYear = activityReport.EndPeriod.Year;

            ws.Cells[row, 0].Value = burdenName ?? "";
            ws.Cells[row, 0].NumberFormat = Model.Global.CurrencyFormat;
            // The DataTable column position is reused as a sheet column index, so the main data
            // sheet's columns must follow the table's column order; a cell on this sheet at that
            // index serves only to get the letter, e.g. index 10 gives K.
            int burdenColumn = _reportDataSource.MainDataTable.Columns.IndexOf(burdenName);
            string burdenColumnName = Worksheet.GetColumnNameFromAddress(ws.Cells[row, burdenColumn].Address);

            for (int year = startYear; year <= endYear; year++)
            {
                // Years without rows get no formula; the empty cell counts as zero in the row
                // totals.
                if (actRowsByYearDict.ContainsKey(year))
                {
                    List<string> burdenCostAddress = new List<string>();
                    foreach (int actRow in actRowsByYearDict[year])
                    {
                        // Individual cell references rather than a range, since one year's rows
                        // need not be contiguous on the main data sheet.
                        burdenCostAddress.Add(string.Format("'{0}'!{1}{2}", mainWorksheetName,
                            burdenColumnName, actRow));
                    }
                    string address = string.Join(",", burdenCostAddress);
                    int columnIndex = yearIndexDict[year]+1;
                    IRange range = ws.Cells[row, columnIndex];
                    range.Value = "=SUM(" + address + ")";
                    range.NumberFormat = Model.Global.CurrencyFormat;
                    range.HorizontalAlignment = HAlign.Right;
                }
            }

            // Adds the row's total pair, the same as for resource rows.
            AddTotalColumns(ws, row, activityReport, yearIndexDict);
        }

        
        /// <summary>
        /// Writes a row's total pair: the hours total sums each year's hours cell and the cost
        /// total sums each year's cost cell. Example: years 2023 to 2024 in B:E and index 20 give
        /// H21 = SUM(B21,D21) and I21 = SUM(C21,E21).
        /// </summary>
        private void AddTotalColumns(IWorksheet ws, int row, ActivityReport activityReport, Dictionary<int, int> yearIndexDict)
        {
            int startYear = activityReport.StartPeriod.Year;
            int endYear = activityReport.EndPeriod.Year;

            // Same position as the header's total pair; endYear must be in the map.
            int hrsTotalColumn = yearIndexDict[endYear] + 2;
            int costTotalColumn = hrsTotalColumn + 1;

            List<string> costAddress = new List<string>();
            List<string> hoursAddress = new List<string>();

            // The A1 row number for this row's addresses.
            int actRowIndex = row + 1;

            for (int year = startYear; year <= endYear; year++)
            {
                int hrsIndex = yearIndexDict[year];
                string hrsColName = Worksheet.GetColumnNameFromAddress(ws.Cells[row, hrsIndex].Address);
                string hrsAddress = string.Format("{0}{1}", hrsColName, actRowIndex);
                // costAddress collects the hours cells and hoursAddress the cost cells; each list
                // feeds the total of the same kind below.
                costAddress.Add(hrsAddress);

                int costIndex = hrsIndex + 1;
                string costColName = Worksheet.GetColumnNameFromAddress(ws.Cells[row, costIndex].Address);
                string costAddr = string.Format("{0}{1}", costColName, actRowIndex);
                hoursAddress.Add(costAddr);
            }

            string totalHrsAddress = string.Join(",", costAddress);
            ws.Cells[row, hrsTotalColumn].Value = "=SUM(" + totalHrsAddress + ")";
            ws.Cells[row, hrsTotalColumn].HorizontalAlignment = HAlign.Right;

            string totalCostAddress = string.Join(",", hoursAddress);
            ws.Cells[row, costTotalColumn].Value = "=SUM(" + totalCostAddress + ")";
            ws.Cells[row, costTotalColumn].NumberFormat = Model.Global.CurrencyFormat;
            ws.Cells[row, costTotalColumn].HorizontalAlignment = HAlign.Right;
        }

        /// <summary>
        /// Appends the input name and value and, for each resource, its name and equation, only
        /// when the configuration has CER columns; null arguments return without writing.
        /// </summary>
        private void AddSensitivityData(IWorksheet mainDataWorksheet, IWorksheet ws, ActivityReport activityReport)
        {
            if(!_reportConfiguration.HasCERColumns() || mainDataWorksheet == null || ws == null || activityReport == null) return;

            // Column index of the equation on the main data sheet, read through the same column
            // map used for hours and cost.
            int equationColIdx = _reportDataSource.MainDataColumnAddressDict[NameDefinition.Equation].Index;
            // A1 is always written, so the used range starts at row 0 and RowCount is the first
            // empty index; the +1 leaves one blank row before this block.
            int rowIdx = ws.UsedRange.RowCount + 1;
            ws.Cells[rowIdx, 0].Value = NameDefinition.InputName;
            ws.Cells[rowIdx, 1].Value = activityReport.InputName;
            rowIdx ++;
            ws.Cells[rowIdx, 0].Value = NameDefinition.InputValue;
            ws.Cells[rowIdx, 1].Value = activityReport.InputValue;
            // Skips one blank row before the per-resource entries.
            rowIdx += 2;

            // Each resource takes three rows: its name, its equation, then a blank row.
            foreach (var kvp in activityReport.ResourceToRowIndexDict)
            {
                ws.Cells[rowIdx, 0].Value = NameDefinition.ResourceName;
                ws.Cells[rowIdx, 1].Value = kvp.Key.Item2;
                rowIdx++;
                ws.Cells[rowIdx, 0].Value = NameDefinition.Equation;
                // kvp.Value is used directly as a zero-based row index on the main data sheet.
                ws.Cells[rowIdx, 1].Value = mainDataWorksheet.Cells[kvp.Value, equationColIdx].Value;
                rowIdx += 2;
            }
        }

        #endregion
    }
}
