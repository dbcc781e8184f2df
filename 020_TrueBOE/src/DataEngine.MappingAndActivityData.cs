/*
 * Builds the activity-mapping report table and the per-activity worksheets for the report
 * workbook, and keeps the lookup tables they depend on. CreateActivityMappingReportData fills
 * ActivityMappingReportData in one of two ways: from WBS activity-to-resource groups, or by
 * summing ResourceMappingReportData rows per mapping item and activity. In both ways the share of
 * an activity's cost comes from the TotalCost held in ActivityIdToRowIndexesDict. The
 * column-address dictionaries map each worksheet header text to its column position and letter.
 * MainDataColumnAddressDict must be filled before FillActivityIdToRowIndexDict or
 * CopyDataToActivityWorksheets run, because both look up their columns in it.
 * CopyDataToActivityWorksheets walks the main data rows in order and calls AddActivityWorksheet
 * once for each run of rows that share an activity ID.
 */
using CommonUtilities;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using TrueBOE.Model;
using static TrueBOE.Model.Global;
using SpreadsheetGear;
using Microsoft.WindowsAPICodePack.Dialogs;

namespace TrueBOE
{
    public partial class DataEngine
    {
        /// <summary>
        /// Rebuilds the table from nothing on every call, with the columns and types listed in
        /// ActivityMappingDataColumnToDataTypeDict, so columns removed by earlier processing come
        /// back.
        /// </summary>
        private void CreateActivityMappingReportData()
        {
            // Replacing the table drops every row built by an earlier call.
            _reportDataSource.ActivityMappingReportData = new DataTable();
            
            // re-add columns which might get removed in add run card
            foreach (KeyValuePair<string, Type> dataColumnToDataTypeKVP in _reportConfiguration.ActivityMappingDataColumnToDataTypeDict)
            {
                _reportDataSource.ActivityMappingReportData.Columns.Add(dataColumnToDataTypeKVP.Key, dataColumnToDataTypeKVP.Value);
            }

            // With the WBSActRes option, each WBS activity gives one row from its own resource
            // rows; without it, rows are merged from the resource mapping report data.
            if(_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                foreach(KeyValuePair<string, WBSActResRows> wbsActToResRowsKVP in _reportDataSource.WBSActToResDict)
                {
                    WBSActResRows wbsActToResRows = wbsActToResRowsKVP.Value;
                    // Activities with no resource rows produce no report row.
                    if(wbsActToResRows.ResRows.Count == 0) { continue; }

                    // create new row
                    string activityId = wbsActToResRows.ActRow[NameDefinition.ActivityID].ToString();
                    string activityName = wbsActToResRows.ActRow[NameDefinition.ActivityName].ToString();
                    // DBNull counts as 0; other values go through Field<double>, so the column
                    // must hold doubles.
                    double totalLabor = wbsActToResRows.ResRows.Sum(r => r[NameDefinition.Labor] == DBNull.Value ? 0 : r.Field<double>(NameDefinition.Labor));
                    double totalCost = wbsActToResRows.ResRows.Sum(r => r[NameDefinition.Cost] == DBNull.Value ? 0 : r.Field<double>(NameDefinition.Cost));

                    // Activities whose resources add up to zero cost are left out of the report
                    // entirely.
                    if (totalCost == 0) { continue; }

                    DataRow reportRow = _reportDataSource.ActivityMappingReportData.NewRow();
                    // Cells are filled by matching column names; a column not matched here, such
                    // as a first-level cost object column, stays DBNull in this branch.
                    foreach(DataColumn reportDataColumn in _reportDataSource.ActivityMappingReportData.Columns)
                    {
                        if(reportDataColumn.ColumnName == NameDefinition.MappingItemID)
                        {
                            reportRow[reportDataColumn] = wbsActToResRows.ActRow[NameDefinition.MappingItemID];
                        }
                        else if (reportDataColumn.ColumnName == NameDefinition.MappingItemName)
                        {
                            reportRow[reportDataColumn] = wbsActToResRows.ActRow[NameDefinition.MappingItemName];
                        }
                        else if (reportDataColumn.ColumnName == NameDefinition.ActivityID)
                        {
                            reportRow[reportDataColumn] = activityId;
                        }
                        else if (reportDataColumn.ColumnName == NameDefinition.ActivityName)
                        {
                            reportRow[reportDataColumn] = activityName;
                        }
                        else if (reportDataColumn.ColumnName == NameDefinition.PercentageAssigned)
                        {
                            // The percentage stays empty when the activity has no entry or its
                            // TotalCost is zero, but the row is still added. For example,
                            // totalCost 250 against a TotalCost of 1000 gives 0.25.
                            if (_reportDataSource.ActivityIdToRowIndexesDict.ContainsKey(activityId))
                            {
                                var rowIndices = _reportDataSource.ActivityIdToRowIndexesDict[activityId];
                                if(rowIndices.TotalCost != 0)
                                {
                                    double percentAssigned = totalCost / rowIndices.TotalCost;
                                    reportRow[reportDataColumn] = percentAssigned;
                                }
                            }
                        }
                        else if (reportDataColumn.ColumnName == NameDefinition.Labor)
                        {
                            reportRow[reportDataColumn] = totalLabor;
                        }
                        else if (reportDataColumn.ColumnName == NameDefinition.Cost)
                        {
                            reportRow[reportDataColumn] = totalCost;
                        }
                    }
                    _reportDataSource.ActivityMappingReportData.Rows.Add(reportRow);
                }
            }
            else
            {
                // Keyed by (MappingItemID, ActivityID), so source rows repeating the same pair
                // merge into one report row.
                Dictionary<Tuple<string, string>, ActivityMappingReportRowData> actMappingReportData = new Dictionary<Tuple<string, string>, ActivityMappingReportRowData>();
                foreach (DataRow srcRow in _reportDataSource.ResourceMappingReportData.Rows)
                {
                    var activityMappingPair = new Tuple<string, string>(srcRow[NameDefinition.MappingItemID].ToString(), srcRow[NameDefinition.ActivityID].ToString());
                    double labor = (srcRow[NameDefinition.Labor] == DBNull.Value || srcRow[NameDefinition.Labor] == null) ? 0 : Convert.ToDouble(srcRow[NameDefinition.Labor]);
                    double cost = (srcRow[NameDefinition.Cost] == DBNull.Value || srcRow[NameDefinition.Cost] == null) ? 0 : Convert.ToDouble(srcRow[NameDefinition.Cost]);
                    // The first row for a pair supplies the mapping item and activity names; later
                    // rows only add their labor and cost.
                    if (actMappingReportData.ContainsKey(activityMappingPair))
                    {
                        ActivityMappingReportRowData data = actMappingReportData[activityMappingPair];
                        data.Labors.Add(labor);
                        data.Costs.Add(cost);
                    }
                    else
                    {
                        ActivityMappingReportRowData data = new ActivityMappingReportRowData();
                        data.MappingItemName = srcRow[NameDefinition.MappingItemName].ToString();
                        data.ActivityName = srcRow[NameDefinition.ActivityName].ToString();
                        data.Labors.Add(labor);
                        data.Costs.Add(cost);
                        actMappingReportData.Add(activityMappingPair, data);
                    }
                }

                IWorksheet mainWorksheet = _reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
                int totalCostColumIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.TotalCost].Index;
                // When no mapping is configured, the first-level cost object is taken from the
                // activity's cost object below.
                bool hasMapping = _reportConfiguration.UserConfiguration.HasMapping();

                // add report data to data table
                foreach (KeyValuePair<Tuple<string, string>, ActivityMappingReportRowData> keyDataPair in actMappingReportData)
                {
                    var id = keyDataPair.Key;
                    var data = keyDataPair.Value;

                    DataRow destRow = _reportDataSource.ActivityMappingReportData.NewRow();

                    // Set when the activity's TotalCost is zero; the row is then dropped rather
                    // than added with an empty percentage.
                    bool skipThisRow = false;
                    foreach (DataColumn destCol in _reportDataSource.ActivityMappingReportData.Columns)
                    {
                        // Columns are visited in table order. The first-level branch below reads
                        // destRow[ActivityID], so the ActivityID column must come before
                        // FirstLevelCostObjectID in the configured columns, or that branch sees
                        // DBNull and leaves both cells empty.
                        if (destCol.ColumnName == NameDefinition.MappingItemID)
                        {
                            destRow[destCol] = id.Item1;
                        }
                        else if (destCol.ColumnName == NameDefinition.MappingItemName)
                        {
                            destRow[destCol] = data.MappingItemName;
                        }
                        else if (destCol.ColumnName == NameDefinition.ActivityID)
                        {
                            destRow[destCol] = id.Item2;
                        }
                        else if (destCol.ColumnName == NameDefinition.ActivityName)
                        {
                            destRow[destCol] = data.ActivityName;
                        }
                        else if (destCol.ColumnName == NameDefinition.FirstLevelCostObjectID)
                        {
                            // default first level item ID and Name to data source. 
                            if (!hasMapping)
                            {
                                var activityId = destRow[NameDefinition.ActivityID];
                                if (activityId != DBNull.Value && activityId.ToString() != String.Empty)
                                {
                                    // Both dictionary lookups throw KeyNotFoundException if the
                                    // activity or its cost object has no entry. The name cell is
                                    // written directly, so a FirstLevelCostObjectName column must
                                    // exist.
                                    var coId = _reportDataSource.ActIdToCoIdNameDict[destRow[NameDefinition.ActivityID].ToString()].Item1;						
                                    destRow[NameDefinition.FirstLevelCostObjectID] = _reportDataSource.CoIdToFirstLevelCoIdDict[coId];
                                    destRow[NameDefinition.FirstLevelCostObjectName] = _reportDataSource.FirstLevelItems[_reportDataSource.CoIdToFirstLevelCoIdDict[coId]];
                                }
                            }
                        }
                        else if (destCol.ColumnName == NameDefinition.PercentageAssigned)
                        {
                            // An activity missing from ActivityIdToRowIndexesDict still gets a
                            // row, with an empty percentage.
                            if (_reportDataSource.ActivityIdToRowIndexesDict.ContainsKey(id.Item2))
                            {
                                var rowIndices = _reportDataSource.ActivityIdToRowIndexesDict[id.Item2];
                                if (rowIndices.TotalCost == 0)
                                {
                                    skipThisRow = true;
                                    // Leaves the column loop at once; the cells not yet filled
                                    // don't matter because the row is never added.
                                    break;
                                }
                                // For example, merged costs of 100 and 150 against a TotalCost of
                                // 1000 give 250 / 1000 = 0.25.
                                double percentAssigned = data.Costs.Sum() / rowIndices.TotalCost;
                                destRow[destCol] = percentAssigned;
                            }
                        }
                        else if (destCol.ColumnName == NameDefinition.Labor)
                        {
                            destRow[destCol] = data.Labors.Sum();
                        }
                        else if (destCol.ColumnName == NameDefinition.Cost)
                        {
                            destRow[destCol] = data.Costs.Sum();
                        }
                    }

                    if (!skipThisRow)
                    {
                        _reportDataSource.ActivityMappingReportData.Rows.Add(destRow);
                    }
                }
            }
        }

        private void RemoveUncessaryRowsColumnsFromMapping()
        {
            IWorksheet worksheet = _reportDataSource.GetWorksheet(_reportDataSource.ResourceMappingWorksheetName);
            int costColumnIndex = GetWorksheetColumnIndex(worksheet, NameDefinition.Cost);
            // Walks from the last used row down to index 1, so the header row at index 0 is never
            // tested.
            for (int i = worksheet.UsedRange.RowCount - 1; i > 0; i--)
            {
                IRange activePeriodFlagCell = worksheet.UsedRange.Cells[i, costColumnIndex];
                if (activePeriodFlagCell.Value != null && Convert.ToDouble(activePeriodFlagCell.Value) == 0)
                {
                    activePeriodFlagCell.EntireRow.Hidden = true;
                }
            }
        }

        /// <summary>
        /// Adds a new worksheet, names it and writes dt into it from A1. The rows are written from
        /// a copy, so blanking MappingItemID does not change the caller's table. dt must have a
        /// MappingItemID column, or the indexer throws.
        /// </summary>
        private void CopyDataToMappingWorksheet(DataTable dt, string mappingWorksheetName)
        {
            // The sheet is added first and renamed after, so it carries the default name until the
            // rename succeeds.
            IWorksheet mappingWorksheet = _reportDataSource.Workbook.Worksheets.Add();
            DataTable tempDt = dt.Copy();
            foreach (var row in tempDt.Rows)
            {
                ((DataRow)row)[NameDefinition.MappingItemID] = " ";
            }

            mappingWorksheet.Name = mappingWorksheetName;
            IRange cell = mappingWorksheet.Cells["A1"];
            cell.CopyFromDataTable(tempDt, SpreadsheetGear.Data.SetDataFlags.None);
        }

        /// <summary>
        /// Fills MainDataColumnAddressDict from the header row of the main data worksheet.
        /// </summary>
        private void CreateMainDataColumnAddressDict()
        {
            IWorksheet mainDataWorksheet = _reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
            if (mainDataWorksheet == null)
            {
                // If HandleError returns, the null check in CreateDataColumnAddressDict returns
                // early, so the dictionary keeps its old contents.
                HandleError("Missing Worksheet " + NameDefinition.WorksheetMainData + "!");
            }
            CreateDataColumnAddressDict(mainDataWorksheet, _reportDataSource.MainDataColumnAddressDict);
        }

        /// <summary>
        /// Works like CreateMainDataColumnAddressDict, but for a named mapping worksheet and a
        /// dictionary the caller supplies.
        /// </summary>
        private void CreateMappingDataColumnAddressDict(string mappingWorksheetName, Dictionary<string, ColumnIndexName> mappingDataColumnAddressDict)
        {
            IWorksheet mappingWorksheet = _reportDataSource.GetWorksheet(mappingWorksheetName);
            if (mappingWorksheet == null)
            {
                HandleError("Missing Worksheet " + mappingWorksheetName + "!");
            }
            CreateDataColumnAddressDict(mappingWorksheet, mappingDataColumnAddressDict);
        }

        /// <summary>
        /// Maps each header cell's text in the first used row to its zero-based position within
        /// UsedRange and its column letter. The position is relative to the used range and the
        /// letter comes from the real address. For example, if the used range starts at column B,
        /// the header at position 0 gets letter "B".
        /// </summary>
        private void CreateDataColumnAddressDict(IWorksheet worksheet, Dictionary<string, ColumnIndexName> dictionary)
        {
            if(worksheet == null) { return; }
            IRange usedRange = worksheet.UsedRange;
            // Cleared only after a worksheet is known to exist, so a null worksheet leaves earlier
            // entries in place.
            dictionary.Clear();
            for (int i = 0; i < usedRange.ColumnCount; i++)
            {
                string columnName = CommonUtilities.Worksheet.GetColumnNameFromAddress(usedRange[0, i].Address); // e.g. A, B, C, ...
                // Two headers with the same text make Add throw ArgumentException, and the
                // position of any blank header is stored under its empty text.
                dictionary.Add(usedRange[0, i].Text, new ColumnIndexName(i, columnName));
            }
        }

        private void CopyDataToInputDiffWorksheet()
        {
            // Does nothing unless the IncludeInputDiff option is set.
            if(!_reportConfiguration.UserConfiguration.Options.IncludeInputDiff) { return; }

            IWorksheet worksheet = _reportDataSource.Workbook.Worksheets.Add();
            CopyWorksheetFromDataTable(worksheet, _reportDataSource.InputDiffDataTable);
        }

        /// <summary>
        /// Rows for one activity must sit next to each other on the main worksheet. If an
        /// activity's rows are split, AddActivityWorksheet is called once for each run.
        /// </summary>
        private void CopyDataToActivityWorksheets()
        {
            IWorksheet mainWorksheet = _reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
            if (mainWorksheet == null) { return; }

            // Each indexer throws KeyNotFoundException if that header is missing from the main
            // worksheet.
            int activityIdColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.ActivityID].Index;
            int resourceIdColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.Resource].Index;
            int periodColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.Period].Index;
            int resourceTypeColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.ResourceType].Index;
            int costObjectColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.CostObject].Index;
            int activityColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.Activity].Index;
            int activityDescColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.ActivityDescription].Index;
            // -1 marks the CER input columns as absent; both are checked before reading so those
            // cells are never touched.
            int inputNameColIndex = -1, inputValueColIndex = -1;
            if (_reportConfiguration.HasCERColumns())
            {
                inputNameColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.InputName].Index;
                inputValueColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.InputValue].Index;
            }

            string currentActivityid = string.Empty;
            Dictionary<Tuple<ResourceType, string, int>, StartEndRow> actByTypeResourceYearDict = new Dictionary<Tuple<ResourceType, string, int>, StartEndRow>();
            ActivityReport activityReport = new ActivityReport();
            // Starts at 1 to skip the header row and stops before RowCount, so every data row of
            // the used range is read.
            for (int r = 1; r < mainWorksheet.UsedRange.RowCount; r++)
            {
                // Converts the zero-based used-range index into a one-based worksheet row,
                // assuming the used range starts at row 1. For example, r = 1 gives row 2.
                int rowInAddress = r + 1;
                string activityId = mainWorksheet.UsedRange[r, activityIdColIndex].Value.ToString();
                // The first data row seeds the current activity, so no empty report is flushed
                // before it.
                if (currentActivityid == string.Empty)
                {
                    currentActivityid = activityId;
                }

                // A new activity ID flushes the finished activity with its year ranges, then
                // starts fresh state for the new one.
                if (currentActivityid != activityId)
                {
                    activityReport.ActivityId = currentActivityid;
                    AddActivityWorksheet(actByTypeResourceYearDict, activityReport);       // create and store activity worksheet
                    actByTypeResourceYearDict.Clear();      // clear for next activity
                    activityReport = new ActivityReport();
                    currentActivityid = activityId;
                }

                string resourceId = mainWorksheet.UsedRange[r, resourceIdColIndex].Value.ToString();
                // The period cell must hold an OLE Automation date stored as a double. Any other
                // type makes the cast throw, and an empty ID, resource or type cell makes ToString
                // throw.
                DateTime period = DateTime.FromOADate((double)mainWorksheet.UsedRange[r, periodColIndex].Value);
                ResourceType resourceType = Global.GetResourceType(mainWorksheet.UsedRange[r, resourceTypeColIndex].Value.ToString());

                // Widens the activity's period span to include this row's date.
                if (period < activityReport.StartPeriod) { activityReport.StartPeriod = period; }
                if (period > activityReport.EndPeriod) { activityReport.EndPeriod = period; }
                // For each descriptive field, the first non-null value found in the activity's
                // rows is kept and later ones are ignored.
                if (activityReport.CostObjectName == string.Empty && mainWorksheet.UsedRange[r, costObjectColIndex].Value != null) { activityReport.CostObjectName = mainWorksheet.UsedRange[r, costObjectColIndex].Value.ToString(); }
                if (activityReport.ActivityName == string.Empty && mainWorksheet.UsedRange[r, activityColIndex].Value != null) { activityReport.ActivityName = mainWorksheet.UsedRange[r, activityColIndex].Value.ToString(); }
                if (activityReport.ActivityDescription == string.Empty && mainWorksheet.UsedRange[r, activityDescColIndex].Value != null) { activityReport.ActivityDescription = mainWorksheet.UsedRange[r, activityDescColIndex].Value.ToString(); }
                if (activityReport.InputName == string.Empty && inputNameColIndex != -1 && mainWorksheet.UsedRange[r, inputNameColIndex].Value != null) { activityReport.InputName = mainWorksheet.UsedRange[r, inputNameColIndex].Value.ToString(); }
                if (activityReport.InputValue == null && inputValueColIndex != -1 && mainWorksheet.UsedRange[r, inputValueColIndex].Value != null) { activityReport.InputValue = mainWorksheet.UsedRange[r, inputValueColIndex].Value.ToString(); }
                // Stores the zero-based used-range index of the first row of each (resource type,
                // resource) pair, not the one-based row used elsewhere.
                if (!activityReport.ResourceToRowIndexDict.ContainsKey(new Tuple<ResourceType, string>(resourceType, resourceId))) { activityReport.ResourceToRowIndexDict.Add(new Tuple<ResourceType, string>(resourceType, resourceId), r); }

                UpdateActivityByYearDict(actByTypeResourceYearDict, rowInAddress, resourceType, resourceId, period.Year);
            }

            // Flushes the last activity, which no ID change follows. An empty worksheet skips
            // this, so no worksheet is added.
            if (currentActivityid != string.Empty)
            {
                activityReport.ActivityId = currentActivityid;
                AddActivityWorksheet(actByTypeResourceYearDict, activityReport);
            }
        }

        /// <summary>
        /// Records the first and last one-based row numbers for each activity and for each
        /// (activity, resource ID) pair on the main worksheet.
        /// </summary>
        private void FillActivityIdToRowIndexDict()
        {
            IWorksheet mainWorksheet = _reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
            if (mainWorksheet == null) { return; }
            // Only the activity-resource dictionary is cleared here; ActivityIdToRowIndexesDict is
            // extended as it stands.
            _reportDataSource.ActivityIdResourceIdToRowIndexesDict.Clear();

            int activityIdColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.ActivityID].Index;
            // Uses the ResourceID column, while CopyDataToActivityWorksheets reads the Resource
            // column.
            int resourceIdColIndex = _reportDataSource.MainDataColumnAddressDict[NameDefinition.ResourceID].Index;
            for (int r = 1; r < mainWorksheet.UsedRange.RowCount; r++)
            {
                int rowInAddress = r + 1;
                string activityId = mainWorksheet.UsedRange[r, activityIdColIndex].Value.ToString();
                string resourceId = mainWorksheet.UsedRange[r, resourceIdColIndex].Value.ToString();
                Tuple<string, string> idPair = new Tuple<string, string>(activityId, resourceId);
                if (_reportDataSource.ActivityIdResourceIdToRowIndexesDict.ContainsKey(idPair))
                {
                    // StartRow keeps the first row seen and EndRow the latest. For example, rows
                    // 2, 3 and 5 give 2 to 5, even if row 4 belongs to another pair.
                    _reportDataSource.ActivityIdResourceIdToRowIndexesDict[idPair].EndRow = rowInAddress;
                }
                else
                {
                    StartEndRow startEndRow = new StartEndRow();
                    startEndRow.StartRow = rowInAddress;
                    startEndRow.EndRow = rowInAddress;
                    _reportDataSource.ActivityIdResourceIdToRowIndexesDict.Add(idPair, startEndRow);
                }

                if (_reportDataSource.ActivityIdToRowIndexesDict.ContainsKey(activityId))
                {
                    _reportDataSource.ActivityIdToRowIndexesDict[activityId].EndRow = rowInAddress;
                }
                else
                {
                    StartEndRow startEndRow = new StartEndRow();
                    startEndRow.StartRow = rowInAddress;
                    startEndRow.EndRow = rowInAddress;
                    _reportDataSource.ActivityIdToRowIndexesDict.Add(activityId, startEndRow);
                }
            }
        }

        // actByYearDict holds the start and end rows per resource type, resource, and year
        private void UpdateActivityByYearDict(Dictionary<Tuple<ResourceType, string, int>, StartEndRow> actByYearDict, int rowInAddress, ResourceType resourceType, string resource, int periodYear)
        {
            // The key includes the year, so an activity whose resource spans two years gets a
            // separate row range for each year.
            var key = new Tuple<ResourceType, string, int>(resourceType, resource, periodYear);
            // The first row seen for a key starts a single-row range.
            if (!actByYearDict.ContainsKey(key))
            {
                var startEndRow = new StartEndRow();
                startEndRow.StartRow = rowInAddress;
                startEndRow.EndRow = rowInAddress;
                actByYearDict.Add(key, startEndRow);
                return;
            }

            StartEndRow rowIndices = actByYearDict[key];
            // With rows fed in increasing order, as CopyDataToActivityWorksheets does, only EndRow
            // grows. The StartRow check covers rows that arrive out of order.
            if (rowInAddress < rowIndices.StartRow)
            {
                rowIndices.StartRow = rowInAddress;
            }
            if (rowInAddress > rowIndices.EndRow)
            {
                rowIndices.EndRow = rowInAddress;
            }
        }
    }
}
