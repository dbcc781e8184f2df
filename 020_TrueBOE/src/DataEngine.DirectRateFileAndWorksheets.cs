/*
 * Builds a quoted, comma-separated direct-rate file from worksheet or mapping data. It also pulls
 * worksheet and escalation grids from the TruePlanning API as 2-D arrays, compounds escalation
 * rates, and moves data between DataTables and SpreadsheetGear worksheets in both directions.
 * ExportProPricerDirectRateFile picks its source by the WBSActRes option. When the option is off
 * it reads worksheet-set rows; when it is on it reads monthly main-data rows reached through
 * resource mappings and also fills the caller's dictionary. The two fetch methods turn (row,
 * column, value) tuples into dense grids through ConvertTuplesToGrid, and GetEscalatedCost reads
 * such a grid with CO2S. The copy methods write DataTables into worksheets and the update methods
 * read cells back by position, sharing state through _reportDataSource.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.IO;
using SpreadsheetGear;
using TruePlanningApi_16_2;
using TrueBOE.Model;
using System.Globalization;

namespace TrueBOE
{
    public partial class DataEngine
    {
        /// <summary>
        /// Writes one quoted CSV line per resource to drrFileName. With WBSActRes off, the lines
        /// come from WorksheetSetsDataTable. With it on, each task resource that has mapping rows
        /// is first added to wbsResToPBSResRowDict. Every entry of that dictionary then becomes a
        /// line of monthly rates, including any entry the caller put there beforehand. A key
        /// already present makes Dictionary.Add throw ArgumentException.
        /// </summary>
        private void ExportProPricerDirectRateFile(string drrFileName, Project project, List<TrueBOE.Model.Task> tasks, Dictionary<Tuple<string, string, string>, SortedDictionary<DateTime, List<Tuple<int, double>>>> wbsResToPBSResRowDict)
        {
            // Collects finished lines from either branch. The file is opened only after both loops
            // finish, so an exception thrown while building lines leaves any existing file
            // untouched.
            var sList = new List<string>();
            // 1) WBSActRes
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes == false)
            {
                // 3) make output structures
                List<string> sList2 = new List<string>();
                // Only columns whose names parse as dates under the invariant culture count as
                // period columns. Their order in the table sets the order of the trailing rate
                // fields on every line.
                foreach (DataColumn col in _reportDataSource.WorksheetSetsDataTable.Columns)
                {
                    DateTime eby;
                    if (DateTime.TryParse(col.ColumnName, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out eby) == true)
                    {
                        sList2.Add(col.ColumnName);
                    }
                }
                string drrLEY1CName = string.Empty;
                // The first date column's name fills the reference field. With no date-named
                // columns that field stays empty and each line ends after its tenth field.
                if (sList2.Count > 0)
                {
                    drrLEY1CName = sList2[0];
                }
                // ctr numbers resource rows within a worksheet. It restarts at 1 whenever the
                // worksheet value differs from the previous counted row, so a worksheet whose rows
                // are not contiguous starts its numbering again.
                int ctr = 1;
                string curWksht = string.Empty;
                foreach (var row in _reportDataSource.WorksheetSetsDataTable.Rows.OfType<DataRow>())
                {
                    // Rows without a resource are skipped before the worksheet check and the
                    // counter increment, so they neither take a number nor reset the count.
                    if (row[NameDefinition.WS_Resource] == System.DBNull.Value)
                    {
                        continue;
                    }
                    if (curWksht != row[NameDefinition.WS_Worksheet].ToString())
                    {
                        curWksht = row[NameDefinition.WS_Worksheet].ToString();
                        ctr = 1;
                    }
                    // "","Labor","4C030","","","4C020_BP","Hours","53.04","08/03/2018","10C00_Tik10C00-WBS_JRD_1","2.37","2.37","2.37","2.37","2.37","2.37"
                    // "CWBS","WorkCategory","Element of Cost","WP/CLIN Number","CAM Email ID","Burden Pool Name","Burden Rate Type","Base Year Rate","Last Rate Effective Date (EBY Format)","CWBS Reference rows","FY23","FY24","FY25","FY26","FY27","FY28"
                    string sCO = row[NameDefinition.WS_CostObject].ToString();
                    string sACT = row[NameDefinition.WS_Activity].ToString();
                    string sRES = row[NameDefinition.WS_Resource].ToString();
                    // Example: the second counted row of worksheet WS1 with resource R7 gives key
                    // WS1_2_R7. That key fills both the first and third fields and prefixes the
                    // burden pool name.
                    string key1 = $"{curWksht}_{ctr}_{sRES}";
                    string bpool = key1 + "_" + NameDefinition.BurdenPool;
                    string sWCAT = $"{row[NameDefinition.WS_ResourceType]}";
                    string sRType = "Cost";
                    string sBYR = string.Empty;
                    string sEBY = string.Empty;
                    // Only the exact string Labor switches the rate type to Hours and fills the
                    // base rate and EBY date. Other categories keep Cost with both fields empty.
                    // Convert.ToDateTime throws on a labor row whose EBY cell is DBNull or not a
                    // date.
                    if (sWCAT == "Labor")
                    {
                        sRType = "Hours";
                        sBYR = row[NameDefinition.WS_UnitCost].ToString();
                        sEBY = Convert.ToDateTime(row[NameDefinition.WS_EBY]).ToShortDateString();
                    }
                    // Fields four and five are left empty between commas. The EBY date uses the
                    // current culture's short date pattern.
                    string sDRR = $"\"{key1}\",\"{sWCAT}\",\"{key1}\",,,\"{bpool}\",\"{sRType}\",\"{sBYR}\",\"{sEBY}\",\"{drrLEY1CName}\"";

                    foreach (string colName in sList2)
                    {
                        // Adds one field per date column, in the same order as sList2, so every
                        // line from this branch has the same field count.
                        sDRR += $",\"{row[colName]}\"";
                    }
                    sList.Add(sDRR);
                    ctr++;
                }
            }
            else
            {
                // WBSActRes
                foreach (var task in tasks)
                {
                    // loop over resources
                    foreach (var resId in task.ResourceIds)
                    {
                        // Resources with no mapping entry, or with an empty list, produce no
                        // dictionary entry and so no output line.
                        if (_reportDataSource.ResourceMappingDataMappingItemIdToRowsDict.ContainsKey(resId) == false)
                        {
                            continue;
                        }
                        var mappings = _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict[resId];
                        if (mappings.Count == 0)
                        {
                            continue;
                        }
                        // The first mapping row alone supplies the name used in the dictionary key
                        // and in the output line.
                        var mappingName = mappings.First()[NameDefinition.MappingItemName].ToString();
                        var dayToDataRowDict = new SortedDictionary<DateTime, List<Tuple<int, double>>>();
                        // The month range runs from the earliest start to the latest end over all
                        // of this resource's mappings. Every assignment is therefore probed over
                        // that shared range, even when its own dates are narrower.
                        var startDate = mappings.Min(r => (DateTime)r[NameDefinition.StartDate]);
                        var endDate = mappings.Max(r => (DateTime)r[NameDefinition.EndDate]);
                        // NumberOfMonths, with its inclusive flag, sets how many monthly keys are
                        // probed from startDate.
                        var monthsBetweenInclusive = CommonUtilities.NumberOfMonths(startDate, endDate, true);
                        var resWorkCat = string.Empty;
                        // loop over assignments
                        foreach (var mRow in mappings)
                        {
                            // get this resource id
                            var resUid = mRow[NameDefinition.ResourceID].ToString();
                            // Each assignment's share later scales the cost and hours taken from
                            // its main-data rows.
                            var assignmentPercent = Convert.ToDouble(mRow[NameDefinition.PercentageAssigned]);  // want double in (0,1]
                            // The first mapping row fixes the work category. Any later row with a
                            // different resource type aborts the whole export.
                            if (resWorkCat == string.Empty)
                            {
                                resWorkCat = mRow[NameDefinition.ResourceType].ToString();
                            }
                            else if (resWorkCat != mRow[NameDefinition.ResourceType].ToString())
                            {
                                throw new Exception($"Resource type is not consistent for this mapped item: {mRow[NameDefinition.MappingItemID]} {mRow[NameDefinition.MappingItemName]} {resWorkCat}");
                            }
                            // Probes one key per month. A main-data row is found only when its
                            // period equals startDate plus i months exactly, since DateTime
                            // equality in the tuple key compares the full value, time of day
                            // included.
                            for (int i = 0; i < monthsBetweenInclusive; i++)
                            {
                                var day = startDate.AddMonths(i);
                                var key = new Tuple<string, DateTime>(resUid, day);
                                // now seach in main data table
                                if (_reportDataSource.MainDataResourceIdPeriodTupleToRowIndexDict.ContainsKey(key))
                                {
                                    var rowIndex = _reportDataSource.MainDataResourceIdPeriodTupleToRowIndexDict[key];
                                    var mainDataRow = _reportDataSource.MainDataTable.Rows[rowIndex];
                                    var indexToPercentAssignmentTuple = new Tuple<int, double>(rowIndex, assignmentPercent);
                                    // Several assignments that land in the same month accumulate
                                    // in that month's list. The sorted dictionary keeps months
                                    // ascending for the output loop.
                                    if (dayToDataRowDict.ContainsKey(day))
                                    {
                                        dayToDataRowDict[day].Add(indexToPercentAssignmentTuple);
                                    }
                                    else
                                    {
                                        var list = new List<Tuple<int, double>>();
                                        list.Add(indexToPercentAssignmentTuple);
                                        dayToDataRowDict.Add(day, list);
                                    }
                                }
                            }

                        }
                        // we are done collecting data rows per day

                        // add to dict for output
                        if (dayToDataRowDict.Count > 0)
                        {
                            // Only resources with at least one matched month are added, so each
                            // value added here holds at least one month.
                            var key = new Tuple<string, string, string>(resId, mappingName, resWorkCat);
                            wbsResToPBSResRowDict.Add(key, dayToDataRowDict);
                        }
                    }
                }
                // create drr rows
                foreach (var kvp in wbsResToPBSResRowDict)
                {
                    var resourceId = kvp.Key.Item1;
                    var mappingName = kvp.Key.Item2;
                    var workCategory = kvp.Key.Item3;
                    // dict of date to list of rows
                    var dateToIndexListDict = kvp.Value;

                    // Holds one rate per month in ascending order. The list supplies the trailing
                    // fields, and its mean supplies the base rate.
                    var burdenPercents = new List<double>();
                    foreach (var dateToIndexKvp in dateToIndexListDict)
                    {
                        var month = dateToIndexKvp.Key;
                        var cost = 0d;
                        double hours = 0d;
                        // Cost and hours are weighted by assignment share, and DBNull cells
                        // contribute nothing. Hours are summed only when the category equals
                        // NameDefinition.Labor.
                        foreach (var indexToPercentAssignmentTuple in dateToIndexKvp.Value)
                        {
                            var index = indexToPercentAssignmentTuple.Item1;
                            var asstPercent = indexToPercentAssignmentTuple.Item2;
                            var mainDataRow = _reportDataSource.MainDataTable.Rows[index];
                            if (mainDataRow[NameDefinition.DirectCost] != System.DBNull.Value)
                            {
                                cost += Convert.ToDouble(mainDataRow[NameDefinition.DirectCost]) * asstPercent;
                            }
                            if (workCategory == NameDefinition.Labor && mainDataRow[NameDefinition.Hours] != System.DBNull.Value)
                            {
                                hours += Convert.ToDouble(mainDataRow[NameDefinition.Hours]) * asstPercent;
                            }
                        }
                        // A labor month gets cost per hour, or 0 when no hours were found; any
                        // other category gets a fixed 1. Example: rows with cost 1000 at share 0.5
                        // and cost 600 at share 1 sum to 1100. Hours 10 and 6 at the same shares
                        // sum to 11, so the month rate is 100.
                        if (workCategory == NameDefinition.Labor)
                        {
                            if (hours > 0)
                            {
                                burdenPercents.Add((cost / hours));
                            }
                            else
                            {
                                burdenPercents.Add(0d);
                            }
                        }
                        else
                        {
                            burdenPercents.Add(1);
                        }
                    }
                    // prepare output fields
                    var cbs = $"{mappingName}_{NameDefinition.BurdenPool}";
                    var burdenPoolRateType = "Cost";
                    // As in the worksheet branch, the rate type is Hours for Labor and Cost
                    // otherwise.
                    if (workCategory == "Labor")
                    {
                        burdenPoolRateType = "Hours";
                    }
                    // This is an average over all months. Twelve labor months at 100 give 100,
                    // and a non-labor resource gives 1.
                    var baseYearRate = burdenPercents.Average();
                    var bpName = "";
                    // Keys are sorted ascending, so First returns the earliest month of the range.
                    // Its short-date text fills the tenth field.
                    var lastDate = dateToIndexListDict.Keys.First();
                    var lastInsertDate = lastDate.ToShortDateString(); //03/01/2021
                    // Unlike the worksheet branch, the ninth field is left empty and the date goes
                    // into the tenth. The first and third fields both use mappingName. Rates are
                    // written with default double formatting in the current culture.
                    var pbsRow = $"\"{mappingName}\",\"{workCategory}\",\"{mappingName}\",,,\"{cbs}\",\"{burdenPoolRateType}\",\"{baseYearRate}\",\"{bpName}\",\"{lastInsertDate}\"";

                    foreach (var p in burdenPercents)
                    {
                        pbsRow += $",\"{p}\"";
                    }
                    sList.Add(pbsRow);
                }
            }


            // write it out
            using (var sw = new StreamWriter(drrFileName, false))
            {
                // The writer was opened with append set to false, so each export replaces the
                // previous file. Records are written one per line in the order they were
                // collected.
                foreach (string rec in sList)
                {
                    sw.WriteLine(rec);
                }
            }
        }

        /// <summary>
        /// This calls TrueSetup Worksheet Data DataLogic to get certain data on the Worksheets. We
        /// read in the tuple formatted data from TruePlanning into a .Net 2 dimensional array for processing
        /// </summary>
        /// <param name="project">This is a TruePlanning project passed into DLL</param>
        /// <returns>Returns a .Net 2 dimensional array containing formatted data</returns>
        public object[,] GetWorksheetDataDumpFast(Project project)
        {
            if (project == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }
            var pluginID = "CWorksheetDataViewLogic"; // this is the datalogic plugin for the worksheet data view
            // The grid options are created for the plugin and tied to the project by its id
            // through the ProjectToken feature. They are passed to GetGridOptions before
            // GetDataSet requests the data.
            GridOptions gridOptions = _application.NewGridOptions(pluginID);
            gridOptions.SetFeatureValue("ProjectToken", project.Id);
            _application.GetGridOptions(gridOptions);
            TruePlanningApi_16_2.DataSet ds = _application.GetDataSet(gridOptions);

            // Only index 0 of the row descriptor, column descriptor and grid is read. The two
            // descriptor lengths set the size of the dense grid, and each row of the value grid
            // holds one (row, column, value) tuple.
            object[,] dHeaders = (object[,])ds.GetRowDescriptor(0);
            object[,] colHeaders = (object[,])ds.GetColumnDescriptor(0);
            object[,] gridValues = (object[,])ds.GetGrid(0);
            var cntRows = gridValues.GetLength(0);
            var rowCnt = dHeaders.GetLength(0);
            var colCnt = colHeaders.GetLength(0);

            // This int overload returns a grid without a header row.
            return ConvertTuplesToGrid(gridValues, rowCnt, colCnt);
        }

        /// <summary>
        /// This calls TruePlanning's Escalation Data DataLogic to get modified escalation data. We
        /// read in the tuple formatted data from TruePlanning into a .Net 2 dimensional array for processing
        /// </summary>
        /// <param name="project">This is a TruePlanning project passed into DLL</param>
        /// <returns>Returns a .Net 2 dimensional array containing formatted data</returns>
        public object[,] GetEscalationDataFast(Project project)
        {
            if (project == null)
            {
                throw new Exception("GetWorksheetDataDump called when Project not open");
            }
            var pluginID = "CProjectEscalationDataEngine";
            GridOptions gridOptions = _application.NewGridOptions(pluginID);
            // Escalation data is requested for this project through its id.
            gridOptions.SetFeatureValue("ProjectToken", project.Id);
            _application.GetGridOptions(gridOptions);
            TruePlanningApi_16_2.DataSet ds = _application.GetDataSet(gridOptions);

            // Uses the same fetch sequence as the worksheet dump. Here the column descriptor is
            // passed whole, so its entries become a header row in the result.
            object[,] dHeaders = (object[,])ds.GetRowDescriptor(0);
            object[,] colHeaders = (object[,])ds.GetColumnDescriptor(0);
            object[,] gridValues = (object[,])ds.GetGrid(0);
            var rowCnt = dHeaders.GetLength(0);
            var colCnt = colHeaders.GetLength(0);

            return ConvertTuplesToGrid(gridValues, rowCnt, colHeaders);
        }

        /// <summary>
        /// Expands sparse tuples, read from columns 0 to 2 of each gridVals row, into a rowCnt by
        /// colCnt array. Row and column numbers are used as indexes unchanged, so each must be
        /// below rowCnt and colCnt or the assignment throws IndexOutOfRangeException. Tuples whose
        /// value is null or has empty text are dropped, and cells with no tuple stay null.
        /// </summary>
        private object[,] ConvertTuplesToGrid(object[,] gridVals, int rowCnt, int colCnt)  //1-based gridVals, rowCnt, colCnt
        {
            // 0-based result array
            var grid = new object[rowCnt, colCnt];

            var upperI = gridVals.GetLength(0); // upper bound of d1 dimension
            for (int i = 0; i < upperI; i++)
            {
                if (gridVals[i, 2] != null && !gridVals[i, 2].ToString().Equals(""))
                {
                    int r = Convert.ToInt32(gridVals[i, 0]);  // c0 is 1-based row (must be ints for 0-based result array)
                    int c = Convert.ToInt32(gridVals[i, 1]);  // c1 is 1-based col
                    grid[r, c] = gridVals[i, 2];
                }
            }
            return grid;
        }

        /// <summary>
        /// Does the same expansion but adds a header row. The column count comes from the first
        /// dimension of headers, and row 0 holds headers[c, 0]. Each tuple row moves down by one,
        /// so tuple (2, 6, 0.03) lands in grid[3, 6].
        /// </summary>
        private object[,] ConvertTuplesToGrid(object[,] gridVals, int rowCnt, object[,] headers)  //1-based gridVals, rowCnt, colCnt
        {
            // 0-based result array
            var gridHeaders = headers; // fields as header
            var colCnt = gridHeaders.GetLength(0);
            rowCnt = rowCnt + 1;  // add 1 for header line
            var grid = new object[rowCnt, colCnt];

            for (var c = 0; c < colCnt; c++)
            {
                grid[0, c] = gridHeaders[c, 0];
            }
            var upperI = gridVals.GetLength(0); // upper bound of d1 dimension
            for (var i = 0; i < upperI; i++)
            {
                if (gridVals[i, 2] != null)
                {
                    if (!gridVals[i, 2].ToString().Equals(""))
                    {
                        int r1 = Convert.ToInt32(gridVals[i, 0]);  // c0 is 1-based row (must be ints for 0-based result array)
                        int c = Convert.ToInt32(gridVals[i, 1]);  // c1 is 1-based col
                        int r = r1 + 1;  // add 1 for headers additiona line
                        grid[r, c] = gridVals[i, 2];
                    }
                }
            }
            return grid;
        }
        /// <summary>
        /// Returns the cell's text, or an empty string when the cell is null or its text is empty.
        /// </summary>
        private string CO2S(object[,] o, int row, int col)
        {
            string sVal = string.Empty;
            if (o[row, col] != null && !o[row, col].ToString().Equals(""))
            {
                sVal = o[row, col].ToString();
            }
            return sVal;
        }

        /// <summary>
        /// Parses the cell with the current culture. Null, empty and unparseable cells all give 0,
        /// so a stored zero cannot be told apart from a missing value.
        /// </summary>
        private double CO2D(object[,] o, int row, int col)
        {
            double dVal = 0;
            var s = string.Empty;
            if (o[row, col] != null && !o[row, col].ToString().Equals(""))
            {
                var value = o[row, col].ToString();
                if (double.TryParse(value, out dVal) == false)
                {
                    dVal = 0;
                }
            }
            return dVal;
        }

        // method name is a bit misleading, it computes escalated budget
        private double GetEscalatedCost(object[,] escData, string escName, int startYear, int year, double value)
        {
            var newValue = value;

            int maxR = escData.GetLength(0);
            int maxC = escData.GetLength(1);

            var cName = 0;
            var yearRow = 0;
            var cnt = -1;

            // DataLogic data may have 9 SheetTypes and more than 1 Presentation Name
            // Could be combining Worksheets and WorksheetGroup derived Escalation

            for (int i = 0; i < maxR; i++)
            {
                // Only the first row with a matching name is used; later rows with the same name
                // are ignored.
                if (CO2S(escData, i, cName) == escName)
                {
                    cnt = i;
                    break;
                }
            }

            if (cnt < 0)
                return newValue;

            // first 5 columns are: presentation name, worksheet name, name, formula and rate
            for (int j = 5; j < maxC; j++)
            {
                var checkYear = CO2S(escData, yearRow, j);

                // Every header cell from column 5 onward must hold an integer, because
                // Convert.ToInt32 throws FormatException on empty or non-numeric text. The start
                // year itself is excluded from compounding.
                if (Convert.ToInt32(checkYear) <= startYear || Convert.ToInt32(checkYear) > year)
                {
                    continue;
                }

                // 'escRow' & j gives esc for year.
                var rateString = CO2S(escData, cnt, j);
                var escalationRate = 1.0; // this only change when string is not empty
                // An empty or unparseable rate leaves the value unchanged for that year. A parsed
                // rate of 0.02 multiplies the value by 1.02.
                if (double.TryParse(rateString, out escalationRate))
                {
                    newValue *= (1 + escalationRate);
                }
            }
            return newValue;
        }

        /// <summary>
        /// For each primary DataTable, writes its contents into the worksheet with the same name.
        /// An existing sheet is cleared first, so no cells from an earlier run remain.
        /// </summary>
        private void CopyDataToPrimaryWorksheets()
        {
            var passedWB = _reportDataSource.Workbook;
            var dumpTables = _reportDataSource.GetPrimaryDataTables();
            IWorksheets wss = passedWB.Worksheets;
            foreach (DataTable dt in dumpTables)
            {
                IWorksheet passedWS = null;
                foreach (IWorksheet item in wss)
                {
                    if (item.Name == dt.TableName)
                    {
                        passedWS = item;
                        break;
                    }
                }
                if (passedWS == null)
                {
                    // A workbook holding only one visible sheet named Sheet1 has that sheet reused
                    // rather than left beside a new one. Otherwise a new sheet is appended.
                    if (wss.Count == 1 && wss[0].Visible == SheetVisibility.Visible && wss[0].Name == "Sheet1")
                    {
                        passedWS = wss[0];
                    }
                    else
                    {
                        passedWS = wss.Add();
                    }
                }
                else
                {
                    passedWS.Cells.Clear();
                }
                CopyWorksheetFromDataTable(passedWS, dt);
            }
        }

        /// <summary>
        /// Runs four preparation steps in a fixed order. The main-data column address dictionary is
        /// built before formatting, row indexing and formula insertion.
        /// </summary>
        private void AdjustPrimaryWorksheets()
        {
            var passedWB = _reportDataSource.Workbook;
            var wss = passedWB.Worksheets;
            CreateMainDataColumnAddressDict();
            FormatPrimaryWorksheets();
            FillActivityIdToRowIndexDict();
            AddFormulaInMainDataWorksheet();
        }
        /// <summary>
        /// Reads the main data worksheet back into MainDataTable, so values computed or edited in
        /// the sheet replace the table's values.
        /// </summary>
        private void UpdatePrimaryDataTables()
        {
            var sourceWS = _reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
            UpdateDataTable(sourceWS, _reportDataSource.MainDataTable);
        }

        /// <summary>
        /// Copies every used cell back into dt by position. Row 0 of the used range is skipped as
        /// the header, worksheet row r goes to table row r - 1, and column c goes to table column
        /// c. The table must already have at least RowCount - 1 rows and ColumnCount columns, or
        /// indexing throws.
        /// </summary>
        private void UpdateDataTable(IWorksheet worksheet, DataTable dt)
        {
            if (worksheet == null)
            {
                HandleError($"Missing Worksheet!");
            }
            if (dt == null)
            {
                HandleError($"Null datatable!");
            }
            for (int r = 1; r < worksheet.UsedRange.RowCount; r++)
            {
                for (int c = 0; c < worksheet.UsedRange.ColumnCount; c++)
                {
                    object v = worksheet.UsedRange[r, c].Value;
                    if (v != null)
                    {
                        var v2 = dt.Columns[c].DataType;
                        // The worksheet hands dates back as OLE Automation serial numbers, so a
                        // double in a DateTime column is converted with FromOADate instead of
                        // ChangeType.
                        if (v2 == typeof(DateTime) && v.GetType() == typeof(double))
                        {
                            dt.Rows[r - 1][c] = DateTime.FromOADate(Convert.ToDouble(v));
                        }
                        else
                        {
                            // Other values are converted to the column's type, and a value that
                            // cannot be converted makes ChangeType throw.
                            dt.Rows[r - 1][c] = Convert.ChangeType(v, v2);
                        }
                    }
                    else
                    {
                        // An empty cell sets the table cell to DBNull, overwriting whatever was
                        // there.
                        dt.Rows[r - 1][c] = System.DBNull.Value;
                    }
                }
            }
        }

        /// <summary>
        /// Runs the resource mapping steps in order. The worksheet is written, its Labor and Cost
        /// columns are read back, then resource and activity report data are built, and the removal
        /// step runs last.
        /// </summary>
        private void CopyDataToMappingWorksheets()
        {
            CopyDataToResourceMappingWorksheets();
            UpdateMappingDataTable();
            CreateResourceMappingReportData();
            CreateActivityMappingReportData();
            RemoveUncessaryRowsColumnsFromMapping();
        }

        /// <summary>
        /// once new data is added, update the resource mapping data table
        /// </summary>
        private void UpdateMappingDataTable()
        {
            var ws = _reportDataSource.GetWorksheet(_reportDataSource.ResourceMappingWorksheetName);
            if (ws == null)
            {
                HandleError($"Missing worksheet: {_reportDataSource.ResourceMappingWorksheetName}");
            }

            // Only the Labor and Cost columns are read back. The index found in the worksheet is
            // also used as the DataTable column index, so both must keep the same column order.
            var c1 = GetWorksheetColumnIndex(ws, NameDefinition.Labor);
            var c2 = GetWorksheetColumnIndex(ws, NameDefinition.Cost);
            var type1 = _reportDataSource.ResourceMappingDataTable.Columns[c1].DataType;
            var type2 = _reportDataSource.ResourceMappingDataTable.Columns[c2].DataType;
            for (int r = 1; r < ws.UsedRange.RowCount; r++)
            {
                // Worksheet row r maps to table row r - 1, after the header. An empty cell leaves
                // the existing table value in place instead of clearing it.
                var v = ws.UsedRange[r, c1].Value;
                if (v != null)
                {
                    _reportDataSource.ResourceMappingDataTable.Rows[r - 1][c1] = Convert.ChangeType(v, type1);
                }
                v = ws.UsedRange[r, c2].Value;
                if (v != null)
                {
                    _reportDataSource.ResourceMappingDataTable.Rows[r - 1][c2] = Convert.ChangeType(v, type2);
                }
            }
        }

        private void CopyDataToResourceMappingWorksheets()
        {
            // The worksheet name is stored first because every later step here looks the sheet up
            // by that name. A table name longer than Global.MaxWorksheetTabNamelength keeps only
            // its first MaxWorksheetTabNamelength - 1 characters.
            _reportDataSource.ResourceMappingWorksheetName = _reportDataSource.ResourceMappingDataTable.TableName;
            if (_reportDataSource.ResourceMappingDataTable.TableName.Length > Global.MaxWorksheetTabNamelength)
            {
                _reportDataSource.ResourceMappingWorksheetName =
                    _reportDataSource.ResourceMappingDataTable.TableName.Substring(0, Global.MaxWorksheetTabNamelength - 1);
            }
            CopyDataToMappingWorksheet(_reportDataSource.ResourceMappingDataTable, _reportDataSource.ResourceMappingWorksheetName);
            CreateMappingDataColumnAddressDict(_reportDataSource.ResourceMappingWorksheetName, _reportDataSource.ResourceMappingDataColumnAddressDict);
            AddFormulaInResourceMappingDataWorksheet();
            FormatMappingDataWorksheet(_reportDataSource.ResourceMappingWorksheetName);
        }

        /// <summary>
        /// Builds ResourceMappingReportData. With WBSActRes on, rows are selected from
        /// ResourceMappingDataTable through WBSActToResDict. Otherwise every worksheet row with a
        /// resource id is used, with columns and types taken from the configuration.
        /// </summary>
        private void CreateResourceMappingReportData()
        {
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                if (_reportDataSource.ResourceMappingReportData == null)
                {
                    _reportDataSource.ResourceMappingReportData = new DataTable();
                }
                else
                {
                    // Clear removes the rows but keeps the columns, so columns are copied only
                    // when the table is first created.
                    _reportDataSource.ResourceMappingReportData.Clear();
                }
                if (_reportDataSource.ResourceMappingReportData.Columns.Count == 0)
                {
                    foreach (DataColumn col in _reportDataSource.ResourceMappingDataTable.Columns)
                    {
                        _reportDataSource.ResourceMappingReportData.Columns.Add(col.ColumnName, col.DataType);
                    }
                }
                foreach (var kvp in _reportDataSource.WBSActToResDict)
                {
                    var pairs = kvp.Value;
                    foreach (var resRow in pairs.ResRows)
                    {
                        // A linear search per resource row returns the first table row whose
                        // mapping item id and resource id match as strings. Rows with no match are
                        // skipped, and a pair listed under several entries is imported once per
                        // listing.
                        DataRow row = _reportDataSource.ResourceMappingDataTable.AsEnumerable().FirstOrDefault(r => r[NameDefinition.MappingItemID].ToString() == resRow[NameDefinition.MappingItemID].ToString()
                        && r[NameDefinition.ResourceID].ToString() == resRow[NameDefinition.ResourceID].ToString());
                        if (row != null)
                        {
                            _reportDataSource.ResourceMappingReportData.ImportRow(row);
                        }
                    }
                }
            }
            else
            {
                _reportDataSource.ResourceMappingReportData = new DataTable();
                // copy data from worksheet to datatable
                // we do this because at some point  we may check for formatting irregularities at the worksheet level
                foreach (KeyValuePair<string, Type> kvp in _reportConfiguration.ResourceMappingDataColumnToDataTypeDict)
                {
                    _reportDataSource.ResourceMappingReportData.Columns.Add(kvp.Key, kvp.Value);
                }
                var ws = _reportDataSource.GetWorksheet(_reportDataSource.ResourceMappingWorksheetName);
                var rng = ws.UsedRange;
                var rng1 = rng[0, 0, 0, rng.ColumnCount - 1];
                var colNameToIndexDict = new Dictionary<string, int>();
                // this is needed
                foreach (DataColumn dc in _reportDataSource.ResourceMappingReportData.Columns)
                {
                    // Every configured column must exist as a worksheet header, or the build stops
                    // with an exception.
                    int c = GetWorksheetColumnIndex(ws, dc.ColumnName);
                    if (c == -1)
                    {
                        throw new Exception($"Can't find {NameDefinition.ResourceName} column: {dc.ColumnName}");
                    }
                    colNameToIndexDict.Add(dc.ColumnName, c);
                }
                // needed
                var uidIndex = colNameToIndexDict[NameDefinition.ResourceID];
                var mappingUidIndex = colNameToIndexDict[NameDefinition.MappingItemID];

                var hasMapping = _reportConfiguration.UserConfiguration.HasMapping(); // if true, there is dsTag and mapping.
                // Row 0 of the used range is the header, and only rows that have a resource id
                // become report rows.
                for (int r = 1; r < rng.RowCount; r++)
                {
                    var r2 = rng[r, uidIndex];
                    var rid = rng[r, mappingUidIndex].Value?.ToString();
                    if (r2.Value != null)  // checking only resource uid
                    {
                        DataRow newRow = _reportDataSource.ResourceMappingReportData.NewRow();
                        // no need for logic here
                        // always add everything. we work with what's available. if its not there, do 0 or null as apporpriate
                        // we must go one column at a time, because there are known types
                        foreach (DataColumn dc in _reportDataSource.ResourceMappingReportData.Columns)
                        {
                            // A null cell leaves the column at its default value. DateTime columns
                            // are converted from OLE Automation numbers with FromOADate, so a
                            // non-double value in such a column makes the cast throw.
                            var v = rng[r, colNameToIndexDict[dc.ColumnName]].Value;
                            if (v != null)
                            {
                                if (dc.DataType == typeof(DateTime))
                                {
                                    newRow[dc.ColumnName] = DateTime.FromOADate((double)v);
                                }
                                else
                                {
                                    newRow[dc.ColumnName] = v;
                                }
                            }
                        }
                        // Without mapping, the first-level cost object id and name are derived
                        // along a chain: resource id to activity id, to cost object id, to
                        // first-level id, to name. A missing key at any step throws
                        // KeyNotFoundException.
                        if (!hasMapping)
                        {
                            var aid = _reportDataSource.ResIdToActIdDict[newRow[NameDefinition.ResourceID].ToString()];
                            var cid = _reportDataSource.ActIdToCoIdNameDict[aid].Item1;
                            newRow[NameDefinition.FirstLevelCostObjectID] = _reportDataSource.CoIdToFirstLevelCoIdDict[cid];
                            newRow[NameDefinition.FirstLevelCostObjectName] = _reportDataSource.FirstLevelItems[_reportDataSource.CoIdToFirstLevelCoIdDict[cid]];
                        }
                        _reportDataSource.ResourceMappingReportData.Rows.Add(newRow);
                    }
                }
            }
        }
    }
}
