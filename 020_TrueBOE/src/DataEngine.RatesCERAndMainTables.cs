/*
 * Turns JSON held in the first cell of input DataTables into the tables and lookups a report reads
 * from _reportDataSource, using column maps from _reportConfiguration. Burden rates become one row
 * per resource input with a double column for each year, plus a dictionary from resource id,
 * worksheet resource name, input name and year to a cell address. CER data becomes a DataSet of
 * six tables, and any sensitivity attached to a cost object selection is passed on by cost object
 * id. PBS data becomes a table of cost objects, a collection of first level cost objects, and a
 * map from each cost object id to its first level id. The main table is built by handing resource
 * and sensitivity data to conversion helpers. The four Create methods do not call each other, each
 * replaces only its own outputs, and each returns early, leaving earlier outputs in place, when
 * its input is missing.
 */
namespace TrueBOE
{
    using Newtonsoft.Json.Linq;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using TrueBOE.Model;

    public partial class DataEngine
    {
        #region * Create DataSets

        //****************************************
        // Calls *
        //****************************************

        private void CreateBurdenRatesDataTable(DataTable burdenRatesJsonTable)
        {
            //*********************************************
            // local variables *
            //*********************************************

            int RowIndex;
            int ColumnIndex;
            int RowOffset;
            int ColumnOffset;
            // BurdenRateYear is used by two loops: it counts across the year span while the year
            // columns are added, then it is reset for each row to place that row's values by
            // position.
            int BurdenRateYear;
            int StartPeriodYear;
            int EndPeriodYear;
            JArray BurdenRatesArray;

            // BurdenRateKey identifies one cell of the rates table by resource id, worksheet
            // resource name, input name and year, and BurdenRateAddress is the address text that
            // key maps to in BurdenRatesDict.
            Tuple<string, string, string, int> BurdenRateKey;
            string BurdenRateAddress;

            //*********************************************
            // check for any data *
            //*********************************************

            if (burdenRatesJsonTable is null)
            {
                // A null table leaves the earlier BurdenRatesDataTable and BurdenRatesDict
                // untouched.
                return;
            }

            //*********************************************
            // check for required Json nodes *
            //*********************************************

            JObject ReportInfo = JObject.Parse(burdenRatesJsonTable.Rows[0][0].ToString());
            // Only the first cell of the first row is read, so the table must have at least one
            // row and that cell must hold a JSON object. The three nodes checked here are the ones
            // the whole method relies on, while the fields of each burden rate entry are read
            // further down without a check.
            if (!ReportInfo.ContainsKey(NameDefinition.JsonBurdenRates) || !ReportInfo.ContainsKey(NameDefinition.JsonStartPeriodYear) || !ReportInfo.ContainsKey(NameDefinition.JsonEndPeriodYear))
            {
                // Returning here also keeps the old dictionary and table, because the dictionary
                // is cleared only after these checks pass.
                return;
            }

            //*********************************************
            // extract required Json nodes *
            //*********************************************

            _reportDataSource.BurdenRatesDict.Clear();

            // The cast requires the burden rates node to be a JSON array, and both year nodes must
            // convert to int. If either fails, the call throws after the dictionary has already
            // been cleared.
            BurdenRatesArray = (JArray)ReportInfo[NameDefinition.JsonBurdenRates];
            StartPeriodYear = ReportInfo[NameDefinition.JsonStartPeriodYear].ToObject<int>();
            EndPeriodYear = ReportInfo[NameDefinition.JsonEndPeriodYear].ToObject<int>();

            //*********************************************
            // create data table *
            //*********************************************

            _reportDataSource.BurdenRatesDataTable = new DataTable();
            _reportDataSource.BurdenRatesDataTable.TableName = NameDefinition.WorksheetBurdenRates;

            // The fixed columns come first, in the enumeration order of the configuration map. The
            // map must include the ResourceID, WorksheetResourceName and WorksheetResourceInput
            // columns, because each row fills them below.
            foreach (KeyValuePair<string, Type> ColumnMap in _reportConfiguration.BurdenRatesColumnToDataTypeDict)
            {
                _ = _reportDataSource.BurdenRatesDataTable.Columns.Add(ColumnMap.Key, ColumnMap.Value);
            }

            // The two offsets turn zero-based positions into the coordinates given to
            // GetExcelAddress: row index 0 is passed as row 2, and the first year is passed as
            // column 4.
            RowOffset = 2;
            ColumnOffset = 4;

            // One double column is added per year, named by the year's digits. For StartPeriodYear
            // 2024 and EndPeriodYear 2026 this adds "2024", "2025" and "2026". If the start year
            // is after the end year, no year columns are added.
            for (BurdenRateYear = StartPeriodYear; BurdenRateYear <= EndPeriodYear; BurdenRateYear++)
            {
                _ = _reportDataSource.BurdenRatesDataTable.Columns.Add(BurdenRateYear.ToString(), typeof(double));
            }

            // Each array entry describes one resource and must carry the resource id, worksheet
            // resource name and inputs nodes. A missing node makes the indexer return null, so the
            // ToString call or the later Properties call throws.
            foreach (JToken BurdenRatesToken in BurdenRatesArray)
            {
                string ResourceId;
                string WorksheetResourceName;

                JObject BurdenRatesValueNode;

                ResourceId = BurdenRatesToken[NameDefinition.JsonResourceId].ToString();
                WorksheetResourceName = BurdenRatesToken[NameDefinition.JsonWorksheetResourceName].ToString();
                BurdenRatesValueNode = (JObject)BurdenRatesToken[NameDefinition.JsonInputs];

                // Multiple inputs help avoid too many nested levels of JSON
                foreach (JProperty BurdenRatesValueProperty in BurdenRatesValueNode.Properties())
                {
                    string WorksheetResourceInput;

                    JArray BurdenRatesValueArray;
                    DataRow BurdenRateRow;

                    // Each property of the inputs object becomes its own row. The property name is
                    // the input name, and its value, which must be a JSON array, holds one rate
                    // per year.
                    WorksheetResourceInput = BurdenRatesValueProperty.Name;
                    BurdenRatesValueArray = (JArray)BurdenRatesValueProperty.Value;

                    BurdenRateRow = _reportDataSource.BurdenRatesDataTable.NewRow();
                    BurdenRateRow[NameDefinition.ResourceID] = ResourceId;
                    BurdenRateRow[NameDefinition.WorksheetResourceName] = WorksheetResourceName;
                    BurdenRateRow[NameDefinition.WorksheetResourceInput] = WorksheetResourceInput;

                    // Values are placed by position, starting at StartPeriodYear, so the first
                    // array element goes to the start year column. An array shorter than the year
                    // span leaves the later year cells as DBNull. The array must not be longer
                    // than the span, because a value past EndPeriodYear would address a year
                    // column that was never added.
                    BurdenRateYear = StartPeriodYear;
                    foreach (JToken BurdenRateValueToken in BurdenRatesValueArray)
                    {
                        BurdenRateRow[BurdenRateYear.ToString()] = BurdenRateValueToken;

                        BurdenRateYear++;
                    }

                    // Rows are added in array order, and that order fixes each row's RowIndex and
                    // therefore the cell address computed for it below.
                    _reportDataSource.BurdenRatesDataTable.Rows.Add(BurdenRateRow);
                }
            }

            // create year sorted columns for dictionary keys
            var yearColumns = new List<int>();
            // Year columns are found by parsing column names, so any column whose name parses as
            // an integer is treated as a year.
            foreach (DataColumn column in _reportDataSource.BurdenRatesDataTable.Columns)
            {
                if (int.TryParse(column.ColumnName, out int columnYear))
                {
                    yearColumns.Add(columnYear);
                }
            }
            // Sorting keeps yearColumnsInOrder ascending, so ColumnIndex is the year's position
            // among the years rather than its index in the table's column collection. With years
            // 2024 to 2026, the year 2025 has ColumnIndex 1.
            yearColumns.Sort();     // sort in ascending
            var yearColumnsInOrder = yearColumns.ToArray();

            // Every row gets one dictionary entry per year, so a table of 3 rows and 3 years gives
            // 9 entries.
            for (RowIndex = 0; RowIndex < _reportDataSource.BurdenRatesDataTable.Rows.Count; RowIndex++)
            {
                DataRow PVRRow = _reportDataSource.BurdenRatesDataTable.Rows[RowIndex];
                var resourceId = PVRRow[NameDefinition.ResourceID].ToString();
                var worksheetResourceName = PVRRow[NameDefinition.WorksheetResourceName].ToString();
                var worksheetResourcenpt = PVRRow[NameDefinition.WorksheetResourceInput].ToString();
                for (ColumnIndex = 0; ColumnIndex < yearColumnsInOrder.Length; ColumnIndex++)
                {
                    var year = yearColumnsInOrder[ColumnIndex];
                    // The key is built from the row's three identifying text values plus the year.
                    // Two rows with the same resource id, resource name and input name would
                    // produce the same key, and Dictionary.Add throws on a duplicate key.
                    BurdenRateKey = new Tuple<string, string, string, int>(resourceId, worksheetResourceName, worksheetResourcenpt, year);
                    // Worked example: the second row (RowIndex 1) and the year 2025 (ColumnIndex
                    // 1) in a 2024 to 2026 span give GetExcelAddress(3, 5).
                    BurdenRateAddress = CommonUtilities.Worksheet.GetExcelAddress(RowIndex + RowOffset, ColumnIndex + ColumnOffset);

                    _reportDataSource.BurdenRatesDict.Add(BurdenRateKey, BurdenRateAddress);
                }
            }
        }

        /// <summary>
        /// Builds a new CERDataSet of six tables from one JSON document. It fills each table from
        /// an array in that document and records the sensitivity of any cost object selection that
        /// carries one.
        /// </summary>
        private void CreateCERDataSet(DataTable cerSelectionJsonTable)
        {
            // The input must be exactly one row by one column. Any other shape, or null, returns
            // without replacing the previous CERDataSet.
            if (cerSelectionJsonTable is null || cerSelectionJsonTable.Rows.Count != 1 || cerSelectionJsonTable.Columns.Count != 1)
            {
                return;
            }

            // The single cell must hold a JSON object, or JObject.Parse throws.
            JObject reportInfo = JObject.Parse(cerSelectionJsonTable.Rows[0][0].ToString());

            // Only four nodes are checked here. The finding-data and Jalvelin selection arrays are
            // read later without a check, so they must be present too, or the loops over them
            // throw.
            if (!reportInfo.ContainsKey(NameDefinition.JsonCERInfoForCostObjectTypes) || !reportInfo.ContainsKey(NameDefinition.JsonCERInfoForCostObjects)
                || !reportInfo.ContainsKey(NameDefinition.JsonCERSelectionForCostObjectTypes) || !reportInfo.ContainsKey(NameDefinition.JsonCERSelectionForCostObjects))
            {
                return;
            }

            // The new DataSet is stored before any array is read. If a later step throws,
            // _reportDataSource keeps this partly filled set, not the previous one.
            _reportDataSource.CERDataSet = new DataSet();

            // Each table is added to the set, named, and given columns from its own configuration
            // map. The row code below writes columns by NameDefinition names, so each map must
            // contain every column written into its table.
            DataTable cerInfoForCostObjectTypesTable = _reportDataSource.CERDataSet.Tables.Add();
            cerInfoForCostObjectTypesTable.TableName = NameDefinition.CERInfoForCostObjectTypesTableName;
            foreach (KeyValuePair<string, Type> columnMap in _reportConfiguration.CERInfoForCostObjectTypesColumnToDataTypeDict)
            {
                _ = cerInfoForCostObjectTypesTable.Columns.Add(columnMap.Key, columnMap.Value);
            }

            DataTable cerInfoForCostObjectsTable = _reportDataSource.CERDataSet.Tables.Add();
            cerInfoForCostObjectsTable.TableName = NameDefinition.CERInfoForCostObjectsTableName;
            foreach (KeyValuePair<string, Type> columnMap in _reportConfiguration.CERInfoForCostObjectsColumnToDataTypeDict)
            {
                _ = cerInfoForCostObjectsTable.Columns.Add(columnMap.Key, columnMap.Value);
            }

            var cerSelectionForCostObjectTypesTable = _reportDataSource.CERDataSet.Tables.Add();
            cerSelectionForCostObjectTypesTable.TableName = NameDefinition.CERSelectionForCostObjectTypesTableName;
            foreach (KeyValuePair<string, Type> columnMap in _reportConfiguration.CERSelectionForCostObjectTypesColumnToDataTypeDict)
            {
                _ = cerSelectionForCostObjectTypesTable.Columns.Add(columnMap.Key, columnMap.Value);
            }

            var cerSelectionsFindingDataTableTable = _reportDataSource.CERDataSet.Tables.Add();
            cerSelectionsFindingDataTableTable.TableName = NameDefinition.CERSelectionsFindingDataTableName;
            foreach (KeyValuePair<string, Type> columnMap in _reportConfiguration.CERSelectionsFindingDataColumnToDataTypeDict)
            {
                _ = cerSelectionsFindingDataTableTable.Columns.Add(columnMap.Key, columnMap.Value);
            }

            DataTable cerSelectionForCostObjectsTable = _reportDataSource.CERDataSet.Tables.Add();
            cerSelectionForCostObjectsTable.TableName = NameDefinition.CERSelectionForCostObjectsTableName;
            foreach (KeyValuePair<string, Type> columnMap in _reportConfiguration.CERSelectionForCostObjectsColumnToDataTypeDict)
            {
                _ = cerSelectionForCostObjectsTable.Columns.Add(columnMap.Key, columnMap.Value);
            }

            DataTable cerSelectionForCostObjectsJalvelinTable = _reportDataSource.CERDataSet.Tables.Add();
            cerSelectionForCostObjectsJalvelinTable.TableName = NameDefinition.CERSelectionForCostObjectsJalvelinTableName;
            // The Jalvelin table uses the same column map as the cost-object selection table, so
            // the two share one schema and a change to that map changes both.
            foreach (KeyValuePair<string, Type> columnMap in _reportConfiguration.CERSelectionForCostObjectsColumnToDataTypeDict)
            {
                _ = cerSelectionForCostObjectsJalvelinTable.Columns.Add(columnMap.Key, columnMap.Value);
            }

            //****************************************
            //' CERInfo for Cost Object To define series *
            //****************************************

            JArray cerInfoForCostObjectTypesArray = (JArray)reportInfo[NameDefinition.JsonCERInfoForCostObjectTypes];

            // Every field read in this loop and in the loops below must be present in each token.
            // A missing field yields a null token, and its ToString call throws.
            foreach (JToken cerInfoForCostObjectTypesToken in cerInfoForCostObjectTypesArray)
            {
                var costObjectDefinitionName = cerInfoForCostObjectTypesToken[NameDefinition.JsonCostObjectDefinitionName].ToString();
                var itemName = cerInfoForCostObjectTypesToken[NameDefinition.JsonItemName].ToString();
                var itemShortName = cerInfoForCostObjectTypesToken[NameDefinition.JsonItemShortName].ToString();
                var itemGroupName = cerInfoForCostObjectTypesToken[NameDefinition.JsonItemGroupName].ToString();
                var itemGroupShortName = cerInfoForCostObjectTypesToken[NameDefinition.JsonItemGroupShortName].ToString();

                DataRow cerInfoForCostObjectTypesRow = cerInfoForCostObjectTypesTable.NewRow();
                cerInfoForCostObjectTypesRow[NameDefinition.CostObjectDefinitionName] = costObjectDefinitionName;
                cerInfoForCostObjectTypesRow[NameDefinition.ItemName] = itemName;
                cerInfoForCostObjectTypesRow[NameDefinition.ItemShortName] = itemShortName;
                cerInfoForCostObjectTypesRow[NameDefinition.ItemGroupName] = itemGroupName;
                cerInfoForCostObjectTypesRow[NameDefinition.ItemGroupShortName] = itemGroupShortName;
                // ItemFullName is not read from the JSON. It is derived from the group name and
                // the item name by CommonUtilities.GetItemFullName.
                cerInfoForCostObjectTypesRow[NameDefinition.ItemFullName] = CommonUtilities.GetItemFullName(itemGroupName, itemName);

                cerInfoForCostObjectTypesTable.Rows.Add(cerInfoForCostObjectTypesRow);
            }

            //****************************************
            //' CERInfo for Cost Object To get data for each series *
            //****************************************

            JArray cerInfoForCostObjectsArray = (JArray)reportInfo[NameDefinition.JsonCERInfoForCostObjects];

            // These rows have the same fields as the cost object type rows, but they are keyed by
            // cost object id instead of definition name.
            foreach (JToken cerInfoForCostObjectsToken in cerInfoForCostObjectsArray)
            {
                var costObjectId = cerInfoForCostObjectsToken[NameDefinition.JsonCostObjectId].ToString();
                var itemName = cerInfoForCostObjectsToken[NameDefinition.JsonItemName].ToString();
                var itemShortName = cerInfoForCostObjectsToken[NameDefinition.JsonItemShortName].ToString();
                var itemGroupName = cerInfoForCostObjectsToken[NameDefinition.JsonItemGroupName].ToString();
                var itemGroupShortName = cerInfoForCostObjectsToken[NameDefinition.JsonItemGroupShortName].ToString();

                DataRow cerInfoForCostObjectsRow = cerInfoForCostObjectsTable.NewRow();
                cerInfoForCostObjectsRow[NameDefinition.CostObjectID] = costObjectId;
                cerInfoForCostObjectsRow[NameDefinition.ItemName] = itemName;
                cerInfoForCostObjectsRow[NameDefinition.ItemShortName] = itemShortName;
                cerInfoForCostObjectsRow[NameDefinition.ItemGroupName] = itemGroupName;
                cerInfoForCostObjectsRow[NameDefinition.ItemGroupShortName] = itemGroupShortName;
                cerInfoForCostObjectsRow[NameDefinition.ItemFullName] = CommonUtilities.GetItemFullName(itemGroupName, itemName);

                cerInfoForCostObjectsTable.Rows.Add(cerInfoForCostObjectsRow);
            }

            //****************************************
            //' Axis selection for Cost Object To define series *
            //****************************************

            JArray cerSelectionForCostObjectTypesArray = (JArray)reportInfo[NameDefinition.JsonCERSelectionForCostObjectTypes];

            // Each axis selection row stores a definition name and an input name, plus the item
            // name and group name of both axes in long and short form.
            foreach (JToken cerSelectionForCostObjectTypesToken in cerSelectionForCostObjectTypesArray)
            {
                var costObjectDefinitionName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonCostObjectDefinitionName].ToString();
                var inputName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonInputName].ToString();

                var xAxisItemName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonXAxisItemName].ToString();
                var xAxisItemGroupName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonXAxisItemGroupName].ToString();
                var yAxisItemName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonYAxisItemName].ToString();
                var yAxisItemGroupName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonYAxisItemGroupName].ToString();

                var xAxisItemShortName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonXAxisItemShortName].ToString();
                var xAxisItemGroupShortName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonXAxisItemGroupShortName].ToString();
                var yAxisItemShortName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonYAxisItemShortName].ToString();
                var yAxisItemGroupShortName = cerSelectionForCostObjectTypesToken[NameDefinition.JsonYAxisItemGroupShortName].ToString();

                DataRow cerSelectionForCostObjectTypesRow = cerSelectionForCostObjectTypesTable.NewRow();
                cerSelectionForCostObjectTypesRow[NameDefinition.CostObjectDefinitionName] = costObjectDefinitionName;
                cerSelectionForCostObjectTypesRow[NameDefinition.InputName] = inputName;

                cerSelectionForCostObjectTypesRow[NameDefinition.XAxisItemName] = xAxisItemName;
                cerSelectionForCostObjectTypesRow[NameDefinition.XAxisItemGroupName] = xAxisItemGroupName;
                cerSelectionForCostObjectTypesRow[NameDefinition.YAxisItemName] = yAxisItemName;
                cerSelectionForCostObjectTypesRow[NameDefinition.YAxisItemGroupName] = yAxisItemGroupName;

                cerSelectionForCostObjectTypesRow[NameDefinition.XAxisItemShortName] = xAxisItemShortName;
                cerSelectionForCostObjectTypesRow[NameDefinition.XAxisItemGroupShortName] = xAxisItemGroupShortName;
                cerSelectionForCostObjectTypesRow[NameDefinition.YAxisItemShortName] = yAxisItemShortName;
                cerSelectionForCostObjectTypesRow[NameDefinition.YAxisItemGroupShortName] = yAxisItemGroupShortName;

                cerSelectionForCostObjectTypesTable.Rows.Add(cerSelectionForCostObjectTypesRow);
            }

            //****************************************
            //' CER Selection Finding Data *
            //****************************************
            JArray cerSelectionsFindingDataArray = (JArray)reportInfo[NameDefinition.JsonCERSelectionsFindingData];
            // Each finding entry adds one row holding a content id and the finding data. The
            // finding data node is stored as its ToString text, so a nested object is kept as JSON
            // text.
            foreach (JToken cerSelectionsFindingDataToken in cerSelectionsFindingDataArray)
            {
                var findingContentID = cerSelectionsFindingDataToken[NameDefinition.JsonFindingContentId].ToString();
                var findingData = cerSelectionsFindingDataToken[NameDefinition.JsonFindingData].ToString();

                DataRow cerSelectionsFindingDataTableTableRow = cerSelectionsFindingDataTableTable.NewRow();
                cerSelectionsFindingDataTableTableRow[NameDefinition.FindingContentID] = findingContentID;
                cerSelectionsFindingDataTableTableRow[NameDefinition.FindingData] = findingData;

                cerSelectionsFindingDataTableTable.Rows.Add(cerSelectionsFindingDataTableTableRow);
            }

            //****************************************
            //' User selection for Cost Object To custom points *
            //****************************************
            JArray cerSelectionForCostObjectsArray = (JArray)reportInfo[NameDefinition.JsonCERSelectionForCostObjects];

            // Each user selection adds its row before any sensitivity is handled, so a sensitivity
            // that fails to parse still leaves its row in the table.
            foreach (JToken cerSelectionForCostObjectsToken in cerSelectionForCostObjectsArray)
            {
                var mappingItemID = cerSelectionForCostObjectsToken[NameDefinition.JsonMappingItemId].ToString();
                var costObjectId = cerSelectionForCostObjectsToken[NameDefinition.JsonCostObjectId].ToString();
                var costObjectDefinitionName = cerSelectionForCostObjectsToken[NameDefinition.JsonCostObjectDefinitionName].ToString();
                var costObjectName = cerSelectionForCostObjectsToken[NameDefinition.JsonCostObjectName].ToString();
                var inputName = cerSelectionForCostObjectsToken[NameDefinition.JsonInputName].ToString();

                var xAxisItemName = cerSelectionForCostObjectsToken[NameDefinition.JsonXAxisItemName].ToString();
                var xAxisItemGroupName = cerSelectionForCostObjectsToken[NameDefinition.JsonXAxisItemGroupName].ToString();
                var yAxisItemName = cerSelectionForCostObjectsToken[NameDefinition.JsonYAxisItemName].ToString();
                var yAxisItemGroupName = cerSelectionForCostObjectsToken[NameDefinition.JsonYAxisItemGroupName].ToString();

                var xAxisItemShortName = cerSelectionForCostObjectsToken[NameDefinition.JsonXAxisItemShortName].ToString();
                var xAxisItemGroupShortName = cerSelectionForCostObjectsToken[NameDefinition.JsonXAxisItemGroupShortName].ToString();
                var yAxisItemShortName = cerSelectionForCostObjectsToken[NameDefinition.JsonYAxisItemShortName].ToString();
                var yAxisItemGroupShortName = cerSelectionForCostObjectsToken[NameDefinition.JsonYAxisItemGroupShortName].ToString();

                DataRow cerSelectionForCostObjectsRow = cerSelectionForCostObjectsTable.NewRow();
                cerSelectionForCostObjectsRow[NameDefinition.MappingItemID] = mappingItemID;
                cerSelectionForCostObjectsRow[NameDefinition.CostObjectID] = costObjectId;
                cerSelectionForCostObjectsRow[NameDefinition.CostObjectDefinitionName] = costObjectDefinitionName;
                cerSelectionForCostObjectsRow[NameDefinition.CostObjectName] = costObjectName;
                cerSelectionForCostObjectsRow[NameDefinition.InputName] = inputName;

                cerSelectionForCostObjectsRow[NameDefinition.XAxisItemName] = xAxisItemName;
                cerSelectionForCostObjectsRow[NameDefinition.XAxisItemGroupName] = xAxisItemGroupName;
                cerSelectionForCostObjectsRow[NameDefinition.YAxisItemName] = yAxisItemName;
                cerSelectionForCostObjectsRow[NameDefinition.YAxisItemGroupName] = yAxisItemGroupName;

                cerSelectionForCostObjectsRow[NameDefinition.XAxisItemShortName] = xAxisItemShortName;
                cerSelectionForCostObjectsRow[NameDefinition.XAxisItemGroupShortName] = xAxisItemGroupShortName;
                cerSelectionForCostObjectsRow[NameDefinition.YAxisItemShortName] = yAxisItemShortName;
                cerSelectionForCostObjectsRow[NameDefinition.YAxisItemGroupShortName] = yAxisItemGroupShortName;

                cerSelectionForCostObjectsTable.Rows.Add(cerSelectionForCostObjectsRow);

                // Sensitivity is optional, and a missing node is skipped. When the node is
                // present, its text is parsed again as a JSON object, and that object's
                // Sensitivity node text goes to Model.Sensitivity.FromJson. The result is passed
                // with the cost object id to UpdateCostObjectToSensitivitiesDict.
                if (cerSelectionForCostObjectsToken[NameDefinition.JsonSensitivityData] != null)
                {
                    var cerSelectionForCostObjectsSensitivityDataText = cerSelectionForCostObjectsToken[NameDefinition.JsonSensitivityData].ToString();
                    var cerSelectionForCostObjectsSensitivityData = JObject.Parse(cerSelectionForCostObjectsSensitivityDataText);
                    var cerSelectionForCostObjectsSensitivity = Model.Sensitivity.FromJson(cerSelectionForCostObjectsSensitivityData[NameDefinition.JsonSensitivity].ToString());
                    UpdateCostObjectToSensitivitiesDict(costObjectId, cerSelectionForCostObjectsSensitivity);
                }
            }

            //****************************************
            //' User Jalvelin selection for Cost Object To custom points *
            //****************************************

            foreach (JToken cerSelectionForCostObjectToken in (JArray)reportInfo[NameDefinition.JsonCERSelectionJalvelinForCostObjects])
            {
                // Each Jalvelin token goes through the helper, which adds the row before it handles
                // any sensitivity.
                AddCERSelectionJalvelinForCostObjectsTableRow(cerSelectionForCostObjectToken, cerSelectionForCostObjectsJalvelinTable);
            }
        }

        /// <summary>
        /// Adds one Jalvelin selection row and records its sensitivity, if any. A null token or null
        /// table is ignored.
        /// </summary>
        private void AddCERSelectionJalvelinForCostObjectsTableRow(JToken token, DataTable cerSelectionForCostObjectsJalvelinTable)
        {
            // If either argument is null, the call does nothing: no row is added and no
            // sensitivity is recorded.
            if (token == null || cerSelectionForCostObjectsJalvelinTable == null)
            {
                return;
            }

            // The fields read here are the same as in the cost object selection loop of
            // CreateCERDataSet, and each must be present for the same reason.
            var mappingItemID = token[NameDefinition.JsonMappingItemId].ToString();
            var costObjectId = token[NameDefinition.JsonCostObjectId].ToString();
            var costObjectDefinitionName = token[NameDefinition.JsonCostObjectDefinitionName].ToString();
            var costObjectName = token[NameDefinition.JsonCostObjectName].ToString();
            var inputName = token[NameDefinition.JsonInputName].ToString();

            var xAxisItemName = token[NameDefinition.JsonXAxisItemName].ToString();
            var xAxisItemGroupName = token[NameDefinition.JsonXAxisItemGroupName].ToString();
            var yAxisItemName = token[NameDefinition.JsonYAxisItemName].ToString();
            var yAxisItemGroupName = token[NameDefinition.JsonYAxisItemGroupName].ToString();

            var xAxisItemShortName = token[NameDefinition.JsonXAxisItemShortName].ToString();
            var xAxisItemGroupShortName = token[NameDefinition.JsonXAxisItemGroupShortName].ToString();
            var yAxisItemShortName = token[NameDefinition.JsonYAxisItemShortName].ToString();
            var yAxisItemGroupShortName = token[NameDefinition.JsonYAxisItemGroupShortName].ToString();

            // The new row takes the Jalvelin table's schema, which is built from the same column
            // map as the cost object selection table, so the same column names apply.
            DataRow cerSelectionForCostObjectsRow = cerSelectionForCostObjectsJalvelinTable.NewRow();
            cerSelectionForCostObjectsRow[NameDefinition.MappingItemID] = mappingItemID;
            cerSelectionForCostObjectsRow[NameDefinition.CostObjectID] = costObjectId;
            cerSelectionForCostObjectsRow[NameDefinition.CostObjectDefinitionName] = costObjectDefinitionName;
            cerSelectionForCostObjectsRow[NameDefinition.CostObjectName] = costObjectName;
            cerSelectionForCostObjectsRow[NameDefinition.InputName] = inputName;

            cerSelectionForCostObjectsRow[NameDefinition.XAxisItemName] = xAxisItemName;
            cerSelectionForCostObjectsRow[NameDefinition.XAxisItemGroupName] = xAxisItemGroupName;
            cerSelectionForCostObjectsRow[NameDefinition.YAxisItemName] = yAxisItemName;
            cerSelectionForCostObjectsRow[NameDefinition.YAxisItemGroupName] = yAxisItemGroupName;

            cerSelectionForCostObjectsRow[NameDefinition.XAxisItemShortName] = xAxisItemShortName;
            cerSelectionForCostObjectsRow[NameDefinition.XAxisItemGroupShortName] = xAxisItemGroupShortName;
            cerSelectionForCostObjectsRow[NameDefinition.YAxisItemShortName] = yAxisItemShortName;
            cerSelectionForCostObjectsRow[NameDefinition.YAxisItemGroupShortName] = yAxisItemGroupShortName;

            cerSelectionForCostObjectsJalvelinTable.Rows.Add(cerSelectionForCostObjectsRow);

            // The row has already been added when the sensitivity is parsed. Sensitivities from
            // this table and from the cost object selection table go into the same dictionary,
            // keyed by cost object id, through UpdateCostObjectToSensitivitiesDict.
            if (token[NameDefinition.JsonSensitivityData] != null)
            {
                var cerSelectionForCostObjectsSensitivityDataText = token[NameDefinition.JsonSensitivityData].ToString();
                var cerSelectionForCostObjectsSensitivityData = JObject.Parse(cerSelectionForCostObjectsSensitivityDataText);
                var cerSelectionForCostObjectsSensitivity = Model.Sensitivity.FromJson(cerSelectionForCostObjectsSensitivityData[NameDefinition.JsonSensitivity].ToString());
                UpdateCostObjectToSensitivitiesDict(costObjectId, cerSelectionForCostObjectsSensitivity);
            }
        }

        /// <summary>
        /// Rebuilds PBSDataTable from the PBS data node, with columns from the given map. Alongside
        /// it, the method rebuilds the collection of first level cost objects and a map from every
        /// cost object id to the first level id it falls under.
        /// </summary>
        private void CreatePBSDataTable(DataTable valueJsonTable, Dictionary<string, Type> columnToDataTypeMap)
        {
            // Null inputs return before anything is cleared, so earlier results stay in place.
            if (valueJsonTable is null || columnToDataTypeMap is null)
            {
                return;
            }

            // ConvertJsonTableToJObjectList supplies the entries to loop over. A null result
            // returns here and also leaves earlier results unchanged.
            List<JObject> pbsDataList = ConvertJsonTableToJObjectList(valueJsonTable, NameDefinition.JsonPBSData);

            if (pbsDataList is null)
            {
                return;
            }

            // reset the cost object to first level cost object and the first level items if it already has data
            _reportDataSource.FirstLevelItems.Clear();
            // Both collections are cleared only once there is data to rebuild them from, and
            // before the loop below refills them.
            _reportDataSource.CoIdToFirstLevelCoIdDict.Clear();

            // create a datatable to store the cost object data
            _reportDataSource.PBSDataTable = new DataTable();

            // add the column to the table
            foreach (KeyValuePair<string, Type> ColumnMap in columnToDataTypeMap)
            {
                _ = _reportDataSource.PBSDataTable.Columns.Add(ColumnMap.Key, ColumnMap.Value);
            }

            foreach (JObject jObjectItem in pbsDataList)
            {
                DataRow pbsDataRecord = _reportDataSource.PBSDataTable.NewRow();

                // The level is converted with Convert.ToInt64, so it must be a number or numeric
                // text. The CostObjectID column takes the cost object order value, and the same
                // value is the key in both first level collections.
                long pbsLevel = Convert.ToInt64(jObjectItem[NameDefinition.JsonCostObjectLevel]);
                string pbsItemValue = jObjectItem[NameDefinition.JsonCostObjectName].ToString();
                string pbsItemOrder = jObjectItem[NameDefinition.JsonCostObjectOrder].ToString();

                pbsDataRecord[NameDefinition.CostObjectLevel] = pbsLevel;
                pbsDataRecord[NameDefinition.CostObjectID] = pbsItemOrder;
                pbsDataRecord[NameDefinition.CostObject] = pbsItemValue;
                pbsDataRecord[NameDefinition.CostObjectDefinitionName] = jObjectItem[NameDefinition.JsonCostObjectDefinitionName].ToString();

                _reportDataSource.PBSDataTable.Rows.Add(pbsDataRecord);

                // if it is a first level item, record it into the first level items
                if (pbsLevel == 1L)
                {
                    // First level items are added in list order, keyed by their order value. The
                    // mapping step below relies on the most recently added first level item.
                    _reportDataSource.FirstLevelItems.Add(pbsItemOrder, pbsItemValue);
                }

                // build a map containing all the mapping of the costobjectIds to their corresponding first level costobject Id
                if (!_reportDataSource.CoIdToFirstLevelCoIdDict.ContainsKey(pbsItemOrder))
                {
                    // Each id maps to the last first level item seen so far, which assumes each
                    // first level item comes before its descendants in the list. Example: ids 10
                    // (level 1), 11 (level 2), 20 (level 1) and 21 (level 3) give 10 to 10, 11 to
                    // 10, 20 to 20 and 21 to 20. If the list starts with an item that is not level
                    // 1, FirstLevelItems is empty and Last throws. Only the first occurrence of an
                    // id is mapped.
                    _reportDataSource.CoIdToFirstLevelCoIdDict.Add(pbsItemOrder, _reportDataSource.FirstLevelItems.Last().Key);
                }
            }
        }

        /// <summary>
        /// Builds the main data table by turning the resources data node and the sensitivity table
        /// into JObject lists. Both lists and the column map go to ConvertJObjectListToDataTable,
        /// which does the table work.
        /// </summary>
        private void CreateMainDataTable(DataTable valueJsonTable, DataTable sensitivityJsonTable, Dictionary<string, Type> columnToDataTypeMap)
        {
            // Only the value table is checked here. The sensitivity table and the column map are
            // passed on as they are, so the helpers decide how a null in either is handled.
            if (valueJsonTable is null)
            {
                return;
            }

            List<JObject> valueDataList = ConvertJsonTableToJObjectList(valueJsonTable, NameDefinition.JsonResourcesData);

            // A null list returns before the sensitivity table is read, so
            // ConvertJObjectListToDataTable is not called.
            if (valueDataList is null)
            {
                return;
            }

            List<JObject> sensitivityDataList = ConvertSensitivityJsonTableToJObject(sensitivityJsonTable);

            ConvertJObjectListToDataTable(valueDataList, sensitivityDataList, columnToDataTypeMap);
        }

        #endregion * Create DataSets
    }
}
