/*
 * Wraps a COM automation application to open, calculate and close projects, keeping the ids of the
 * projects it opened in a set. Grid data sets fetched through the API support object are turned
 * into the report data source and report configuration passed in at construction, both filled in
 * place. Report methods use the first id in the set, and most of them first check that exactly one
 * project is open. The usual order is OpenProject, then CreateReportData to build every report
 * table and reconcile CER selections, then FillReportData to write those tables into worksheets.
 * Close shuts the application down.
 */
using PRICEChartLibrary;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.InteropServices;
using CommonUtilities;
using CommonUtilities.Extensions;
using Newtonsoft.Json;
using SpreadsheetGear;
using System.Text.RegularExpressions;
using System.IO;
using TruePlanningApi_16_2;
using TrueBOE.Model;
using static TrueBOE.Model.Global;
using IWorksheet = SpreadsheetGear.IWorksheet;
using DataSet = System.Data.DataSet;
namespace TrueBOE
{
    public partial class DataEngine
    {
        #region Class Members
        /// <summary>
        /// COM application object that every project and grid call goes through; Close nulls it
        /// after shutting the application down.
        /// </summary>
        private Application _application;
        /// <summary>
        /// Ids of projects opened by OpenProject and not yet closed. Being a set, reopening the
        /// same project adds no second entry. Methods that need one project check Count == 1 and
        /// then use First().
        /// </summary>
        private HashSet<string> _projectIds;
        private ReportDataSource _reportDataSource;
        private ReportConfiguration _reportConfiguration;
        private PRICEChartControl _priceChartControl;
        public HashSet<string> ProjectIds { get => _projectIds; set => _projectIds = value; }
        public ReportDataSource ReportDataSource { get => _reportDataSource; set => _reportDataSource = value; }
        public ReportConfiguration ReportConfiguration { get => _reportConfiguration; set => _reportConfiguration = value; }
        public PRICEChartControl PriceChartControl { get => _priceChartControl; set => _priceChartControl = value; }
        #endregion Class Members
        #region Constructors and Destructors
        /// <summary>
        /// Creates the application by COM activation from a fixed class id, so that class must be
        /// registered on the machine. The data source and configuration are kept by reference, and
        /// later calls fill them in place rather than replacing them.
        /// </summary>
        public DataEngine(ReportDataSource reportDataSource, ReportConfiguration reportConfiguration)
        {
            _tpApiSupport = new TPApiSupport_16_2.TPApiSupport();
            _application = (Application)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")));
            _projectIds = new HashSet<string>();
            _priceChartControl = new PRICEChartControl();
            _reportDataSource = reportDataSource;
            _reportConfiguration = reportConfiguration;
        }
        #endregion Constructors and Destructors
        #region Methods
        /// <summary>
        /// Opens and calculates the project before recording its id, so a project whose open or
        /// calculation throws never enters the set. Returns (id, empty) on success and (empty,
        /// exception message) on any failure, so callers check Item2 rather than catching.
        /// </summary>
        public Tuple<string, string> OpenProject(string projectPath)
        {
            try
            {
                Project project = (Project)_application.OpenProject(projectPath, Type.Missing, Type.Missing);
                project.Calculate();
                if (!_projectIds.Contains(project.Id))
                {
                    _projectIds.Add(project.Id);
                }
                return new Tuple<string, string>(project.Id, string.Empty);
            }
            catch (Exception ex)
            {
                return new Tuple<string, string>(string.Empty, ex.Message);
            }
        }
        /// <summary>
        /// Null or empty ids are ignored.
        /// </summary>
        public void CloseProject(string projectId)
        {
            if (string.IsNullOrEmpty(projectId))
            {
                return;
            }
            // Only projects this engine opened are closed; an id not in the set is ignored even if
            // the application has such a project open. The id is removed only after Close returns,
            // so it stays tracked if Close throws.
            if (_projectIds.Contains(projectId))
            {
                _application.Projects.ItemById(projectId).Close();
                _projectIds.Remove(projectId);
            }
        }
        /// <summary>
        /// Keeps projectId open and closes every other tracked project; projectId itself need not
        /// be in the set. A null or empty argument closes nothing.
        /// </summary>
        public void CloseAllProjectsButThisOne(string projectId)
        {
            if (string.IsNullOrEmpty(projectId))
            {
                return;
            }
            // Ids are collected first because removing items from the HashSet while enumerating it
            // throws InvalidOperationException.
            List<string> projectIdsToClose = new List<string>();
            foreach (string id in _projectIds)
            {
                if (id != projectId)
                {
                    projectIdsToClose.Add(id);
                }
            }
            foreach (string id in projectIdsToClose)
            {
                _application.Projects.ItemById(id).Close();
                _projectIds.Remove(id);
            }
        }
        /// <summary>
        /// Reads the project type from the report data source, not from the open project, so the
        /// answer reflects whatever data was last loaded there. Only UNKNOWN counts as not current.
        /// </summary>
        public bool IsProjectCurrentVersion()
        {
            if(_reportDataSource.ProjectProperties.ProjectType == ProjectTypes.UNKNOWN)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Serializes the user configuration to JSON, stores it in the single open project's
        /// BOEConfiguration and saves. An exactly empty newName saves in place; any other value
        /// goes to SaveAs. Throws when zero or several projects are open, or when the project
        /// lookup returns null.
        /// </summary>
        public void SaveUserConfiguration(string newName)
        {
            if (_projectIds.Count != 1)
            {
                throw new Exception(NameDefinition.ErrorMultipleProjectsExist);
            }
            string jsonString = JsonConvert.SerializeObject(_reportConfiguration.UserConfiguration);
            Project curProject = _application.Projects.ItemById(_projectIds.First());
            if (curProject == null)
            {
                throw new Exception(NameDefinition.ErrorCantFindProject);
            }
            curProject.BOEConfiguration = jsonString;
            if (newName == String.Empty)
            {
                curProject.Save();
                return;
            }
            curProject.SaveAs(newName);
        }
        /// <summary>
        /// Reloads the user configuration from the JSON stored in the single open project. The
        /// deserialized object replaces the previous one, and its selected mapping name is then set
        /// to currentMappingName. Throws on zero or several open projects.
        /// </summary>
        public void FillCER(string currentMappingName)
        {
            if (_projectIds.Count != 1)
            {
                throw new Exception(NameDefinition.ErrorMultipleProjectsExist);
            }
            Project curProject = _application.Projects.ItemById(_projectIds.First());
            if (curProject == null)
            {
                throw new Exception(NameDefinition.ErrorCantFindProject);
            }
            _reportConfiguration.UserConfiguration.Clear();
            _reportConfiguration.UserConfiguration = JsonConvert.DeserializeObject<UserConfiguration>(curProject.BOEConfiguration);
            _reportConfiguration.UserConfiguration.SelectMappingName = currentMappingName;
        }
        /// <summary>
        /// Reads the mapping-node list grid for the given project and returns its aName values
        /// sorted, e.g. rows B, A give [A, B]. Duplicates are kept. Returns null, not an empty
        /// list, when the grid is missing, has no rows, or lacks an aName column.
        /// </summary>
        public List<string> GetMappingNames(string projectId)
        {
            string gridType = "CMappingNodeListViewBuilder";
            Dictionary<string, string> featureValues = new Dictionary<string, string>();
            featureValues.Add("ProjectToken", projectId);
            featureValues.Add("Type", "Project");
            // Only the first table of the returned data set is read.
            DataTable dataTable = GetDataGrid(gridType, featureValues, null, 0);
            if (dataTable == null || dataTable.Rows.Count == 0 || !dataTable.Columns.Contains("aName"))
            {
                return null;
            }
            List<string> mappingNames = new List<string>();
            foreach (DataRow row in dataTable.Rows)
            {
                mappingNames.Add(row["aName"].ToString());
            }
            mappingNames.Sort();
            return mappingNames;
        }
        public void ClearReportData()
        {
            _reportDataSource.Clear();
        }
        /// <summary>
        /// Rebuilds every report table for the single open project. It fetches the monthly resource
        /// data set, reloads the user configuration from the project's stored JSON and sorts the
        /// returned tables by name into the grid variables. Each builder then receives its table,
        /// or null when no table of that name came back. Any exception clears the data tables and
        /// is reported through HandleError instead of propagating.
        /// </summary>
        public void CreateReportData()
        {
            if(_projectIds.Count != 1)
            {
                HandleError("Multiple projects are opened right now. Can't create BOE report for multiple projects.");
            }     
            try
            {
                //create the data source table based on the dataSet    
                string projectId = _projectIds.First();
                Project curProject = _application.Projects.ItemById(projectId);
                // The first cost object's name is used as the system cost object name.
                _reportDataSource.SystemCostObjectName = curProject.CostObjects[0].Name;

                // A null data set ends the build before the configuration is reloaded or any table
                // is cleared, so tables from an earlier build stay as they were.
                DataSet multiGridDataSet = GetResourceMonthlyData(projectId);
                if(multiGridDataSet == null)
                {
                    HandleError("Main data set is null.");
                    return;
                }    
                string boeConfigJson = curProject.BOEConfiguration;
                //set counterpart variable
                _reportConfiguration.UserConfiguration = JsonConvert.DeserializeObject<UserConfiguration>(boeConfigJson);

                DataTable gridValue = null;
                DataTable gridDirectRate = null;
                DataTable gridBurdenRate = null;
                DataTable gridCERSelection = null;
                DataTable gridSensitivity = null;
                DataTable gridInputDiff = null;
                DataTable gridProjectproperties = null;
                DataTable gridWorksheetSets = null;
                DataTable gridMapping = null;
                // The input-diff grid is fetched only when this option is on. If it is off, or the
                // fetch returns no tables, CreateInputDiffDataTable receives null.
                if (_reportConfiguration.UserConfiguration.Options.IncludeInputDiff == true)
                {
                    DataSet inputDiffDataSet = GetInputDiffData(projectId);
                    if (inputDiffDataSet != null && inputDiffDataSet.Tables.Count > 0)
                    {
                        gridInputDiff = inputDiffDataSet.Tables[0];
                    }
                }
                // Exact name matches are tested before the two prefix matches. If several tables
                // share the worksheet-set or mapping prefix, the last one enumerated is kept.
                foreach (DataTable dataTable in multiGridDataSet.Tables)
                {
                    if (dataTable.TableName == NameDefinition.GridValue)
                    {
                        gridValue = dataTable;
                    }
                    else if (dataTable.TableName == NameDefinition.GridDirectRates)
                    {
                        gridDirectRate = dataTable;
                    }
                    else if (dataTable.TableName == NameDefinition.GridBurdenRates)
                    {
                        gridBurdenRate = dataTable;
                    }
                    else if (dataTable.TableName == NameDefinition.GridCERSelection)
                    {
                        gridCERSelection = dataTable;
                    }
                    else if (dataTable.TableName == NameDefinition.GridSensitivity)
                    {
                        gridSensitivity = dataTable;
                    }
                    else if (dataTable.TableName == NameDefinition.GridProjectproperties)
                    {
                        gridProjectproperties = dataTable;
                    }
                    else if (dataTable.TableName.StartsWith(NameDefinition.GridWorksheetSets))
                    {
                        gridWorksheetSets = dataTable;
                    }
                    else if (dataTable.TableName.StartsWith(NameDefinition.GridMapping_))
                    {
                        gridMapping = dataTable;
                    }
                }
                // Old tables and the sensitivity dictionary are cleared first, so nothing from a
                // previous build mixes into the new one.
                _reportDataSource.ClearDataTables();
                _reportDataSource.CostObjectToSensitivitiesDict.Clear();
                // The final reconciliation step reads tables out of CERDataSet by name, so it has
                // to run after CreateCERDataSet has built them.
                CreateDirectRatesDataTable(gridDirectRate);
                CreateBurdenRatesDataTable(gridBurdenRate);
                CreateCERDataSet(gridCERSelection);       
                CreatePBSDataTable(gridValue, _reportConfiguration.PBSDataColumnToDataTypeDict);
                CreateMainDataTable(gridValue, gridSensitivity, _reportConfiguration.MainDataColumnToDataTypeDict);
                CreateMappingDataTables(gridMapping, _reportConfiguration.ResourceMappingDataColumnToDataTypeDict);
                CreateInputDiffDataTable(gridInputDiff);
                CreateProjectProperties(gridProjectproperties);
                CreateWorksheetSets(gridWorksheetSets);
                //Update based on Configuration
                UpdateWBSCERSelectionJalvelinForCostObjects();
            }
            catch(Exception ex)
            {
                _reportDataSource.ClearDataTables();
                HandleError("can't convert json source into data table!\n\n$" + ex.Message);
            }
        }
        /// <summary>
        /// Writes the prepared data source into the workbook. Non-primary sheets are cleared first,
        /// primary sheets are written, adjusted and their data tables refreshed, and then the
        /// mapping and activity sheets are written and formatted. The main data sheet is left
        /// active. Nothing in the workbook changes when the data source reports itself null.
        /// </summary>
        public void FillReportData()
        {
            if(_reportDataSource.IsDataSourceNull())
            {
                return;
            }
            ClearNonPrimaryWorksheets();
            CopyDataToPrimaryWorksheets();
            AdjustPrimaryWorksheets();
            // fill primary data tables
            UpdatePrimaryDataTables();
            CopyDataToMappingWorksheets();
            CopyDataToActivityWorksheets();
            FormatNonPrimaryWorksheets();
            SetActiveWorksheet(NameDefinition.WorksheetMainData);
        }
        /// <summary>
        /// Renames the sheet after the table and pastes the table from A1. For the rate and
        /// main-data tables, the ID columns are set to text format first, so numeric-looking IDs
        /// are kept as text. Null arguments make this a no-op.
        /// </summary>
        public void CopyWorksheetFromDataTable(IWorksheet worksheet, DataTable dataTable)
        {
            if (worksheet == null || dataTable == null)
            {
                return;
            }
            worksheet.Name = dataTable.TableName;
            //must not use rangeSelected = wb.Action.ActiveSheet.UsedRange, to prevent null singularity error from happening for empty worksheet.
            IRange rangeSelected = worksheet.Cells["A1"];
            if (dataTable.TableName == NameDefinition.WorksheetBurdenRates ||
                dataTable.TableName == NameDefinition.WorksheetDirectRates)
            {
                // Columns[name] returns null for a missing column, so reading Ordinal requires
                // these tables to contain ResourceID.
                int resIDIndex = dataTable.Columns[NameDefinition.ResourceID].Ordinal;
                CommonUtilities.Worksheet.SetRangeFormat(worksheet, 0, resIDIndex, dataTable.Rows.Count, resIDIndex, Global.TextFormat);
            }
            else if(dataTable.TableName == NameDefinition.WorksheetMainData)
            {
                //must set these columns format to text format first. otherwise numbers will be generated showing xxxE+xx.
                int costIDIndex = dataTable.Columns[NameDefinition.CostObjectID].Ordinal;
                CommonUtilities.Worksheet.SetRangeFormat(worksheet, 0, costIDIndex, dataTable.Rows.Count, costIDIndex, Global.TextFormat);
                int actIDIndex = dataTable.Columns[NameDefinition.ActivityID].Ordinal;
                CommonUtilities.Worksheet.SetRangeFormat(worksheet, 0, actIDIndex, dataTable.Rows.Count, actIDIndex, Global.TextFormat);
                int resIDIndex = dataTable.Columns[NameDefinition.ResourceID].Ordinal;
                CommonUtilities.Worksheet.SetRangeFormat(worksheet, 0, resIDIndex, dataTable.Rows.Count, resIDIndex, Global.TextFormat);
                //resource mapping table
                int actResIDIndex = dataTable.Columns[NameDefinition.MappingItemID].Ordinal;
                CommonUtilities.Worksheet.SetRangeFormat(worksheet, 0, actResIDIndex, dataTable.Rows.Count, actResIDIndex, Global.TextFormat);
            }
            rangeSelected.CopyFromDataTable(dataTable, SpreadsheetGear.Data.SetDataFlags.None);
        }
        /// <summary>
        /// Builds the CSV, resource XML, burden and direct-rate file names from the task file path
        /// by swapping the extension, e.g. folder\job.tsk gives folder\job plus each extension
        /// constant. The shared collections start empty and are passed to the exporters in this
        /// sequence, so each exporter sees whatever the earlier ones added. Only the first tracked
        /// project is exported.
        /// </summary>
        public void ExportProPricerFiles(string tskFileName)
        {
            string fileFolder = Path.GetDirectoryName(tskFileName);
            string fileName = Path.GetFileNameWithoutExtension(tskFileName);
            string csvFileName = Path.Combine(fileFolder, fileName + NameDefinition.ExtensionCSV);
            string resXMLFileName = Path.Combine(fileFolder, fileName + NameDefinition.ExtensionXML);
            string burFileName = Path.Combine(fileFolder, fileName + NameDefinition.ExtensionBUR);
            string ddrFileName = Path.Combine(fileFolder, fileName + NameDefinition.ExtensionDDR);
            List<Task> tasks = new List<Task>();
            Dictionary<string, string> projectIdToResourceIdDict = new Dictionary<string, string>();
            Dictionary<Tuple<string, string, string>, SortedDictionary<DateTime, List<Tuple<int, double>>>> resIdToResInfoDict =
                new Dictionary<Tuple<string, string, string>, SortedDictionary<DateTime, List<Tuple<int, double>>>>();
            Project curProject = _application.Projects.ItemById(_projectIds.First());
            ExportProPricerTskFile(tskFileName, tasks);
            ExportProPricerResourceXMLFile(resXMLFileName, curProject, tasks, projectIdToResourceIdDict);
            ExportProPricerDirectRateFile(ddrFileName, curProject, tasks, resIdToResInfoDict);
            ExportProPricerBurdenRateFile(burFileName, curProject, tasks, resIdToResInfoDict);
            ExportProPricerCsvFile(csvFileName, tasks, projectIdToResourceIdDict);
        }
        /// <summary>
        /// Builds the mapping report table keyed on MappingItemID/Name when a mapping is
        /// configured, and on CostObjectID/Name otherwise. A mapping summary with WBSActRes set
        /// copies the activity mapping report data. Any other call groups ResourceMappingDataTable
        /// rows by item id and sums Labor and Cost, e.g. two rows for item 1.2 with Labor 3 and 5
        /// give one row with Labor 8. The rename map then appends units to the Labor and Cost
        /// headers.
        /// </summary>
        public static DataTable GetMappingReportTable(
            bool isForMappingSummary,
            ReportDataSource reportDataSource,
            ReportConfiguration reportConfiguration)
        {
            string itemId = NameDefinition.MappingItemID;
            string itemName = NameDefinition.MappingItemName;

            if (!reportConfiguration.UserConfiguration.HasMapping())
            {
                itemId = NameDefinition.CostObjectID;
                itemName = NameDefinition.CostObjectName;
            }

            Dictionary<string, string> ColumnNameToColumnRenameDict = new Dictionary<string, string>();
            ColumnNameToColumnRenameDict.Add(itemId, itemId);
            ColumnNameToColumnRenameDict.Add(itemName, itemName);
            ColumnNameToColumnRenameDict.Add(NameDefinition.Labor, NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours));
            ColumnNameToColumnRenameDict.Add(NameDefinition.Cost, NameDefinition.GetItemWithUnit(NameDefinition.Cost, reportConfiguration.CurrencySymbol));

            DataTable dataTable = null;
            //if wbs activity resource is set to true, then use activity based table.
            if (reportConfiguration.UserConfiguration.Options.WBSActRes && isForMappingSummary)
            {
                dataTable = reportDataSource.ActivityMappingReportData.Copy();
            }
            else
            {
                // Sum over double? skips nulls and returns 0 when every value is null. The id and
                // name come from the first row of each group.
                dataTable = reportDataSource.ResourceMappingDataTable.AsEnumerable().
                                                    GroupBy(r => r.Field<string>(itemId)).
                                                    Select(g =>
                                                    {
                                                        double? labor = 0.0;
                                                        double? cost = 0.0;
                                                        DataRow dataRow = reportDataSource.ResourceMappingDataTable.NewRow();
                                                        labor = g.Sum(r => r.Field<double?>(NameDefinition.Labor));
                                                        cost = g.Sum(r => r.Field<double?>(NameDefinition.Cost));
                                                        dataRow[itemId] = g.Select(r => r.Field<string>(itemId)).First();
                                                        dataRow[itemName] = g.Select(r => r.Field<string>(itemName)).First();
                                                        dataRow[NameDefinition.Labor] = labor;
                                                        dataRow[NameDefinition.Cost] = cost;
                                                        return dataRow;
                                                    }).CopyToDataTable();
            }

            CommonUtilities.AdjustColumns(dataTable, ColumnNameToColumnRenameDict);
            return dataTable;
        }
        public void BuildWBSActToResDict()
        {
            _reportDataSource.WBSActToResDict.Clear();
            for (int iIndex = 0; iIndex < _reportDataSource.ResourceMappingDataTable.Rows.Count; ++iIndex)
            {
                DataRow row = _reportDataSource.ResourceMappingDataTable.Rows[iIndex];
                // If the WBSActToResDict doesn't contain a key for MappingItemID, add the MappingItemID key. 
                string key = row[NameDefinition.MappingItemID].ToString();
                if (!_reportDataSource.WBSActToResDict.ContainsKey(key))
                {
                    //OK, what we're really trying to do is to search for regex on row[NameDefinition.MappingItemID].ToString()
                    //with key + "." + (pattern of digits).  So something like key ="1.1.1" and search the Mapping Item ID to see if it has 
                    //something a single decimal followed by digits. We also have to make sure we're not searching the same row
                    string escapedSearchString = key.Replace(".", "\\.");
                    string searchString = "^" + escapedSearchString + "\\.(\\d+)$";
                    var searchTerm = new Regex(searchString);
                    var matchingRows = _reportDataSource.ResourceMappingDataTable.AsEnumerable().Where(x => (searchTerm.IsMatch(x.Field<string>(NameDefinition.MappingItemID))) && x.Field<string>(NameDefinition.ResourceID) != null && x.Field<string>(NameDefinition.ResourceID) != "");
                    if (matchingRows.Count() > 0)
                    {
                        Global.WBSActResRows tmpSheetRows = new Global.WBSActResRows();
                        tmpSheetRows.ActRow = row;
                        tmpSheetRows.ResRows.AddRange(matchingRows);
                        _reportDataSource.WBSActToResDict.Add(key, tmpSheetRows);
                    }
                }
            }
        }
        /// <summary>
        /// Reconciles CER selections for WBS activities in three passes. First, an empty activity
        /// cost-object table is seeded with one row per distinct CostObjectID among CER rows whose
        /// MappingItemID starts with each activity key's prefix from GetStartWithString. Next, a
        /// new list is built from WBSCERSelectionForCostObjects: the general entry with an empty
        /// MappingName is copied whole, and each named mapping gets per-activity copies retagged
        /// with the activity id. Last, edits already stored for the same mapping name are applied
        /// to matching items, and the new list replaces the old one.
        /// </summary>
        public void UpdateWBSCERSelectionJalvelinForCostObjects()
        {
            // Tables[name] returns null when no table has that name, so both tables must already
            // exist in CERDataSet.
            DataTable wbsCERSelectionJalvelinForCostObjectTable = _reportDataSource.CERDataSet.Tables[NameDefinition.CERSelectionForCostObjectsJalvelinTableName];
            DataTable wbsCERSelectionTable = _reportDataSource.CERDataSet.Tables[NameDefinition.CERSelectionForCostObjectsTableName];
            if (wbsCERSelectionJalvelinForCostObjectTable.Rows.Count == 0)
            {
                foreach (var wbsActResRow in _reportDataSource.WBSActToResDict)
                {
                    string wbsActId = wbsActResRow.Key;
                    var cERSelectionJalvelinForCostObjects = wbsCERSelectionTable.AsEnumerable().
                                                                          Where(r => r.Field<string>(NameDefinition.MappingItemID).StartsWith(
                                                                              CommonUtilities.GetStartWithString(wbsActId)));
                    if (cERSelectionJalvelinForCostObjects.Any())
                    {
                        //get the distinct based on costObjectID
                        DataView view = new DataView(cERSelectionJalvelinForCostObjects.CopyToDataTable());
                        // ToTable with distinct set to true keeps one row for each CostObjectID.
                        var distinctValues = view.ToTable(true, NameDefinition.CostObjectID);
                        if (distinctValues != null)
                        {
                            foreach (DataRow distinctRow in distinctValues.Rows)
                            {
                                var newRow = wbsCERSelectionJalvelinForCostObjectTable.Rows.Add();
                                newRow[NameDefinition.CostObjectID] = distinctRow[NameDefinition.CostObjectID];
                                newRow[NameDefinition.MappingItemID] = wbsActId;
                            }
                        }
                    }
                }
            }
            List<WbsCERSelectionJalvelinForCostObject> wbsCERSelectionJalvelinForCostObjects = new List<WbsCERSelectionJalvelinForCostObject>();
            foreach (var wbsCERSelectionForCostObject in _reportConfiguration.UserConfiguration.WBSCERSelectionForCostObjects)
            {
                WbsCERSelectionJalvelinForCostObject wbsCERSelectionJalvelinForCostObject = new WbsCERSelectionJalvelinForCostObject();
                wbsCERSelectionJalvelinForCostObject.MappingName = wbsCERSelectionForCostObject.MappingName;
                //General CER Settings in the UI will have an empty MappingName
                if (wbsCERSelectionJalvelinForCostObject.MappingName == String.Empty)
                {
                    //This is where we put the Global CER Settings in the UI
                    foreach (CERSelectionForCostObject CERItemSelected in wbsCERSelectionForCostObject.CERSelectionForCostObjects)
                    {
                        CERSelectionForCostObject copyCERItemSelected = CERItemSelected.Copy();
                        wbsCERSelectionJalvelinForCostObject.CERSelectionJalvelinForCostObjects.Add(copyCERItemSelected);
                    }
                    wbsCERSelectionJalvelinForCostObjects.Add(wbsCERSelectionJalvelinForCostObject);
                    continue;
                }
                //Loop through each wbsActResRow.
                foreach (var wbsActResRow in _reportDataSource.WBSActToResDict)
                {
                    string wbsActId = wbsActResRow.Key;

                    //Find the CERSelectionForCostObject in the current wbsCERSelection that has the same MappingItemID to see what the user
                    //has previously selected as an override for this WBSActivity.
                    var cERSelectionJalvelinForCostObject =
                        wbsCERSelectionForCostObject.CERSelectionForCostObjects.Where(
                            r => r.MappingItemId.StartsWith(
                                CommonUtilities.GetStartWithString(wbsActId)));
                    if (cERSelectionJalvelinForCostObject.Any())
                    {
                        //List to keep track if we've already added a CostObjectID selection.
                        List<string> costObjectIDList = new List<string>();
                        foreach (CERSelectionForCostObject CERItemSelected in cERSelectionJalvelinForCostObject)
                        {
                            //Add only if we haven't already added this CostObjectID
                            if (costObjectIDList.Contains(CERItemSelected.CostObjectId)==false)
                            {
                                costObjectIDList.Add(CERItemSelected.CostObjectId);
                                CERSelectionForCostObject copyCERItemSelected = CERItemSelected.Copy();
                                //Update the MappingItemID of the copy since it will be the WBS Activity
                                copyCERItemSelected.MappingItemId = wbsActId;
                                wbsCERSelectionJalvelinForCostObject.CERSelectionJalvelinForCostObjects.Add(copyCERItemSelected);
                            }
                        }

                    }
                }
                //Now add this Config to the Collection of Configurations
                wbsCERSelectionJalvelinForCostObjects.Add(wbsCERSelectionJalvelinForCostObject);

            }
            //Now we need to override any Activity-level selections
            foreach (WbsCERSelectionJalvelinForCostObject WbsCERSelectionJalvelinForCostObject in wbsCERSelectionJalvelinForCostObjects)
            {
                //Find the matching wbsCERSelection for this mapping.  This is the one that hte user has (possibly) edited
                string mappingName = WbsCERSelectionJalvelinForCostObject.MappingName;
                // This reads the list as it stood before the replacement at the end of this
                // method, so edits the user made earlier carry over into the rebuilt entries.
                WbsCERSelectionJalvelinForCostObject wbsCERSelectionForCostObject = _reportConfiguration.UserConfiguration.WBSCERSelectionJalvelinForCostObjects.FirstOrDefault(x => x.MappingName == mappingName);
                if (wbsCERSelectionForCostObject != null)
                {
                    List<CERSelectionForCostObject> CERSelections = WbsCERSelectionJalvelinForCostObject.CERSelectionJalvelinForCostObjects;
                    foreach (CERSelectionForCostObject originalItem in wbsCERSelectionForCostObject.CERSelectionJalvelinForCostObjects)
                    {
                        //See if there is a matching MappingItemId/CostObjectId in the wbsCERSelection to see if there's an update
                        var updatedItem = CERSelections.FirstOrDefault(x => x.MappingItemId == originalItem.MappingItemId && x.CostObjectDefinitionName == originalItem.CostObjectDefinitionName);
                        if (updatedItem != null)
                        {
                            //Only update the items that we want to be changed
                            updatedItem.InputName = originalItem.InputName;
                            if (updatedItem.XAxisItemShortName != originalItem.XAxisItemShortName)
                            {
                                updatedItem.XAxisItemName = originalItem.XAxisItemName;
                                updatedItem.XAxisItemShortName = originalItem.XAxisItemShortName;
                            }
                            if (updatedItem.XAxisItemGroupShortName != originalItem.XAxisItemGroupShortName)
                            {
                                updatedItem.XAxisItemGroupName = originalItem.XAxisItemGroupName;
                                updatedItem.XAxisItemGroupShortName = originalItem.XAxisItemGroupShortName;

                            }
                            if (updatedItem.YAxisItemShortName != originalItem.YAxisItemShortName)
                            {
                                updatedItem.YAxisItemName = originalItem.YAxisItemName;
                                updatedItem.YAxisItemShortName = originalItem.YAxisItemShortName;
                            }
                            if (updatedItem.YAxisItemGroupShortName != originalItem.YAxisItemGroupShortName)
                            {
                                updatedItem.YAxisItemGroupName = originalItem.YAxisItemGroupName;
                                updatedItem.YAxisItemGroupShortName = originalItem.YAxisItemGroupShortName;

                            }
                        }
                    }
                }
            }
            // Clear followed by AddRange replaces the contents but keeps the same list object, so
            // anything holding a reference to the list sees the new entries.
            _reportConfiguration.UserConfiguration.WBSCERSelectionJalvelinForCostObjects.Clear();
            _reportConfiguration.UserConfiguration.WBSCERSelectionJalvelinForCostObjects.AddRange(wbsCERSelectionJalvelinForCostObjects);
        }
        /// <summary>
        /// Shuts the application down once; a second call does nothing because the field has been
        /// nulled. The project id set is not cleared.
        /// </summary>
        public void Close()
        {
            if (_application != null)
            {
                _application.CloseApplication();
                _application = null;
            }
        }
        #endregion Methods

        #region Private Methods
        /// <summary>
        /// Creates grid options of the given type, applies every feature value and then every
        /// feature list, and fetches the result through the API support object. Either dictionary
        /// may be null.
        /// </summary>
        private DataSet GetDataSet(string gridType, Dictionary<string, string> featureValues, Dictionary<string, string> featureLists)
        {
            GridOptions gridOptions = _application.NewGridOptions(gridType);
            if (featureValues != null)
            {
                foreach (KeyValuePair<string, string> kvp in featureValues)
                {
                    gridOptions.SetFeatureValue(kvp.Key, kvp.Value);
                }
            }
            if (featureLists != null)
            {
                foreach (KeyValuePair<string, string> kvp in featureLists)
                {
                    gridOptions.SetFeatureList(kvp.Key, kvp.Value);
                }
            }
            return _tpApiSupport.GetDataSet(_application, gridOptions);
        }
        /// <summary>
        /// Returns the table at gridIndex, where 0 is the first table. Returns null when no data
        /// set comes back or the data set has gridIndex or fewer tables.
        /// </summary>
        private DataTable GetDataGrid(string gridType, Dictionary<string, string> featureValues, Dictionary<string, string> featureLists, int gridIndex)
        {
            DataSet dataSet = GetDataSet(gridType, featureValues, featureLists);
            if (dataSet == null || dataSet.Tables.Count <= gridIndex)
            {
                return null;
            }
            return dataSet.Tables[gridIndex];
        }
        #endregion Private Methods
    }
}
