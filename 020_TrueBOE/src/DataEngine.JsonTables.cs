/*
 * Turns JSON documents held in single-cell DataTables (one row, one column) into typed DataTables
 * and lookup dictionaries on _reportDataSource, and builds the named inputs used to request two of
 * those data sets through GetDataSet. ConvertJsonTableToJObjectList and
 * ConvertSensitivityJsonTableToJObject parse the cell and pull out a root array. The mapping and
 * main-data builders then create a fresh table and index dictionaries from those objects. The
 * builders replace or clear their targets only after the input passes its checks, so a rejected
 * input leaves the previous results in place. CostObjectToSensitivitiesDict is never cleared here
 * and keeps entries across calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


using TrueBOE.Model;

namespace TrueBOE
{
    public partial class DataEngine
    {
        /// <summary>
        /// Builds ResourceMappingDataTable with one column per map entry, in the map's enumeration
        /// order, and one row per mapping JSON object. Only column names matched by the branches
        /// below get a value, and a JSON null leaves the cell DBNull. Rows are also indexed by
        /// mapping item id and by the (mapping item id, resource id) pair. The map must contain the
        /// ResourceID column, because every row's resource id is read back after the row is added.
        /// </summary>
        private void CreateMappingDataTables(DataTable mappingDataJsonTable, Dictionary<string /*data column name*/, Type> resColumnToDataTypeMap)
        {
            // A null input returns before anything is cleared, so the previous mapping table and
            // its dictionaries stay as they were.
            if (mappingDataJsonTable == null)
            {
                return;
            }

            // Null here means the table was not exactly one row by one column. The earlier data is
            // again left untouched.
            List<JObject> jObjectList = ConvertJsonTableToJObjectList(mappingDataJsonTable, NameDefinition.JsonMappingResourceData);
            if (jObjectList == null)
            {
                return;
            }

            // Both indexes are cleared only after the input is accepted, so they always describe
            // the table that is built next.
            _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict.Clear();
            _reportDataSource.ResourceMappingDataMappingItemIdResourceIdTupleToRowDict.Clear();

            _reportDataSource.ResourceMappingDataTable = new DataTable();
            _reportDataSource.ResourceMappingDataTable.TableName = mappingDataJsonTable.TableName;
            foreach (KeyValuePair<string, Type> kvp in resColumnToDataTypeMap)
            {
                _reportDataSource.ResourceMappingDataTable.Columns.Add(kvp.Key, kvp.Value);
            }

            foreach (JObject jObject in jObjectList)
            {
                DataRow newDataRow = _reportDataSource.ResourceMappingDataTable.NewRow();
                // The id and name keys must be present in every object. For a missing key the
                // JObject indexer returns null, and ToString then throws NullReferenceException.
                string mappingItemId = jObject[NameDefinition.JsonMappingItemId].ToString();
                string mappingItemName = jObject[NameDefinition.JsonMappingItemName].ToString();

                foreach (KeyValuePair<string, Type> kvp in resColumnToDataTypeMap)
                {
                    // Each column name is compared against the known names in turn. A column whose
                    // name matches no branch stays DBNull in every row.
                    if (kvp.Key == NameDefinition.MappingItemID)
                    {
                        newDataRow[kvp.Key] = mappingItemId;
                    }
                    else if (kvp.Key == NameDefinition.MappingItemName)
                    {
                        newDataRow[kvp.Key] = mappingItemName;
                    }
                    else if (kvp.Key == NameDefinition.MappingItemIndent)
                    {
                        // The Type check tells a JSON null apart from a real value. The key itself
                        // must exist, because a missing key yields a null token and reading Type
                        // throws.
                        if (jObject[NameDefinition.JsonIndent].Type != JTokenType.Null)
                        {
                            // Indent is converted with ToObject<int>, so it must be an
                            // integer-compatible JSON value.
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonIndent].ToObject<int>();
                        }
                    }
                    else if (kvp.Key == NameDefinition.ResourceID)
                    {
                        if (jObject[NameDefinition.JsonResourceId].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceId].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.ResourceName)
                    {
                        if (jObject[NameDefinition.JsonResourceName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceName].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.ResourceType)
                    {
                        if (jObject[NameDefinition.JsonResourceType].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceType].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.DistributionType)
                    {
                        if (jObject[NameDefinition.JsonDistributionType].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonDistributionType].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.ActivityID)
                    {
                        if (jObject[NameDefinition.JsonActivityId].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonActivityId].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.ActivityName)
                    {
                        if (jObject[NameDefinition.JsonActivityName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonActivityName].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.CostObjectID)
                    {
                        if (jObject[NameDefinition.JsonCostObjectId].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonCostObjectId].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.CostObjectName)
                    {
                        if (jObject[NameDefinition.JsonCostObjectName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonCostObjectName].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.StartDate)
                    {
                        // StartDate and EndDate come from the first and last period fields and are
                        // converted to DateTime.
                        if (jObject[NameDefinition.JsonFirstPeriod].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonFirstPeriod].ToObject<DateTime>();
                        }
                    }
                    else if (kvp.Key == NameDefinition.EndDate)
                    {
                        if (jObject[NameDefinition.JsonLastPeriod].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonLastPeriod].ToObject<DateTime>();
                        }
                    }
                    else if (kvp.Key == NameDefinition.PercentageAssigned)
                    {
                        if (jObject[NameDefinition.JsonPercentageAssigned].Type != JTokenType.Null)
                        {
                            // The percentage is stored as a double. Its range is not checked here.
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonPercentageAssigned].ToObject<double>();
                        }
                    }
                    else if (kvp.Key == NameDefinition.WorksheetSetName)
                    {
                        if (jObject[NameDefinition.JsonWorksheetSetName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonWorksheetSetName].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.WorksheetCOName)
                    {
                        if (jObject[NameDefinition.JsonWorksheetCOName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonWorksheetCOName].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.WorksheetActName)
                    {
                        if (jObject[NameDefinition.JsonWorksheetActName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonWorksheetActName].ToString();
                        }
                    }
                    else if (kvp.Key == NameDefinition.WorksheetResName)
                    {
                        if (jObject[NameDefinition.JsonWorksheetResName].Type != JTokenType.Null)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonWorksheetResName].ToString();
                        }
                    }
                }
                // The row is added to the table before it is indexed, so both dictionaries hold
                // rows that belong to the table.
                _reportDataSource.ResourceMappingDataTable.Rows.Add(newDataRow);

                // Rows sharing a mapping item id are grouped in input order under one list.
                if (_reportDataSource.ResourceMappingDataMappingItemIdToRowsDict.ContainsKey(mappingItemId))
                {
                    _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict[mappingItemId].Add(newDataRow);
                }
                else
                {
                    List<DataRow> newList = new List<DataRow>();
                    newList.Add(newDataRow);
                    _reportDataSource.ResourceMappingDataMappingItemIdToRowsDict.Add(mappingItemId, newList);
                }

                {
                    // If the resource id cell was left DBNull, ToString gives an empty string.
                    // Such rows are keyed as (mappingItemId, "").
                    string resId = newDataRow[NameDefinition.ResourceID].ToString();
                    {
                        Tuple<string, string> tuple = new Tuple<string, string>(mappingItemId, resId);
                        // When a pair repeats, the first row keeps the slot and later rows are
                        // reachable only through the per-item list.
                        if (!_reportDataSource.ResourceMappingDataMappingItemIdResourceIdTupleToRowDict.ContainsKey(tuple))
                        {
                            _reportDataSource.ResourceMappingDataMappingItemIdResourceIdTupleToRowDict.Add(tuple, newDataRow);
                        }
                    }
                }
            }

            //per CR Nov. 16 2020 - Setup the mapping for WBS -> Activities - > Resource if option is selected
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                // This runs after the table and both indexes are complete, and only when the
                // WBSActRes option is set.
                BuildWBSActToResDict();
            }
        }

        /// <summary>
        /// Builds InputDiffDataTable from the array under the input-diff key. It has nine string
        /// columns and one row per array element.
        /// </summary>
        private void CreateInputDiffDataTable(DataTable inputDiffDataJsonTable)
        {
            // The input must be exactly one row by one column. Anything else returns without
            // touching the existing table.
            if (inputDiffDataJsonTable == null || inputDiffDataJsonTable.Rows.Count != 1 || inputDiffDataJsonTable.Columns.Count != 1)
            {
                return;
            }

            // JObject.Parse throws on malformed JSON, and nothing has been replaced by then.
            JObject jObject = JObject.Parse(inputDiffDataJsonTable.Rows[0][0].ToString());
            // A document without the array key leaves the previous InputDiffDataTable in place.
            if (!jObject.ContainsKey(NameDefinition.JsonInputDiffData))
            {
                return;
            }

            _reportDataSource.InputDiffDataTable = new DataTable();
            _reportDataSource.InputDiffDataTable.TableName = NameDefinition.InputDiffTableName;
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.Row, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.CostObjectName, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.InputName, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.DefaultValue, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.DefaultUnits, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.Value, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.Units, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.Notes, typeof(string));
            _reportDataSource.InputDiffDataTable.Columns.Add(NameDefinition.FindingData, typeof(string));

            // The value must be a JSON array. The cast throws InvalidCastException for any other
            // token type.
            JArray inputDiffDataJsonArray = (JArray)jObject[NameDefinition.JsonInputDiffData];
            foreach (JToken jToken in inputDiffDataJsonArray)
            {
                DataRow newRow = _reportDataSource.InputDiffDataTable.NewRow();
                // Every field except finding data must be present on each element. A missing one
                // gives a null token, and ToString throws.
                newRow[NameDefinition.Row] = jToken[NameDefinition.JsonRow].ToString();
                newRow[NameDefinition.CostObjectName] = jToken[NameDefinition.JsonCostObjectName].ToString();
                newRow[NameDefinition.InputName] = jToken[NameDefinition.JsonInputName].ToString();
                newRow[NameDefinition.DefaultValue] = jToken[NameDefinition.JsonDefaultValue].ToString();
                newRow[NameDefinition.DefaultUnits] = jToken[NameDefinition.JsonDefaultUnits].ToString();
                newRow[NameDefinition.Value] = jToken[NameDefinition.JsonValue].ToString();
                newRow[NameDefinition.Units] = jToken[NameDefinition.JsonUnits].ToString();
                newRow[NameDefinition.Notes] = jToken[NameDefinition.JsonNotes].ToString();
                // Finding data is optional. When it is absent the cell stays DBNull.
                if(jToken[NameDefinition.JsonFindingData] != null)
                {
                    newRow[NameDefinition.FindingData] = jToken[NameDefinition.JsonFindingData].ToString();
                }
                _reportDataSource.InputDiffDataTable.Rows.Add(newRow);
            }
        }

        /// <summary>
        /// Resets ProjectProperties from the single-cell JSON. Only the project type is read, and
        /// it is set only when its key exists.
        /// </summary>
        private void CreateProjectProperties(DataTable projectPropertiesDataJsonTable)
        {
            if (projectPropertiesDataJsonTable == null || projectPropertiesDataJsonTable.Rows.Count != 1 || projectPropertiesDataJsonTable.Columns.Count != 1)
            {
                return;
            }

            JObject jObject = JObject.Parse(projectPropertiesDataJsonTable.Rows[0][0].ToString());

            // Clear runs after the shape check. A valid document that lacks the project type key
            // therefore leaves the properties cleared with no type set.
            _reportDataSource.ProjectProperties.Clear();

            if (jObject[NameDefinition.JsonProjectPropertiesProjectType] != null)
            {
                // The value is read as a long and cast to the enum. A C# enum cast accepts any
                // number, including ones that match no named member.
                _reportDataSource.ProjectProperties.ProjectType = (Global.ProjectTypes)jObject[NameDefinition.JsonProjectPropertiesProjectType].ToObject<long>();
            }
        }

        /// <summary>
        /// Builds WorksheetSetsDataTable. Columns come from the configured column map first, then
        /// one double column for each other property of the first object. Each object becomes one
        /// row. Every object may only use property names that the first object or the map already
        /// defines. Assigning to a column that does not exist throws ArgumentException.
        /// </summary>
        private void CreateWorksheetSets(DataTable worksheetSetsJsonTable)
        {
            List<JObject> jObjectList = ConvertJsonTableToJObjectList(worksheetSetsJsonTable, NameDefinition.JsonWorksheetSets);
            // Both a null list and an empty list return early, keeping the previous
            // WorksheetSetsDataTable.
            if (jObjectList == null || jObjectList.Count == 0)
            {
                return;
            }

            _reportDataSource.WorksheetSetsDataTable = new DataTable();

            foreach (KeyValuePair<string, Type> kvp in _reportConfiguration.WorksheetSetDataColumnToDataTypeDict)
            {
                _reportDataSource.WorksheetSetsDataTable.Columns.Add(kvp.Key, kvp.Value);
            }

            foreach (JProperty jProperty in jObjectList[0].Properties())
            {
                string wsMapItemPropName = jProperty.Name;
                // Properties already in the configured map keep their configured type. Only
                // unknown names become double columns.
                if (!_reportDataSource.WorksheetSetsDataTable.Columns.Contains(wsMapItemPropName))
                {
                    _reportDataSource.WorksheetSetsDataTable.Columns.Add(wsMapItemPropName, typeof(double));
                }
            }

            foreach (JObject jObject in jObjectList)
            {
                DataRow newDataRow = _reportDataSource.WorksheetSetsDataTable.NewRow();

                foreach (JProperty jProperty in jObject.Properties())
                {
                    // Values that IsJTokenNullOrEmpty rejects are skipped, so those cells stay
                    // DBNull.
                    if (!IsJTokenNullOrEmpty(jProperty.Value))
                    {
                        // The token itself is assigned, and the column's type decides how the cell
                        // stores it. A value that cannot convert to that type makes the assignment
                        // throw.
                        newDataRow[jProperty.Name] = jProperty.Value;
                    }
                }
                _reportDataSource.WorksheetSetsDataTable.Rows.Add(newDataRow);
            }
        }

        /// <summary>
        /// Returns null for a null or empty project id, without calling GetDataSet. Otherwise it
        /// asks the named data engine for resource monthly data, passing every input as a string.
        /// </summary>
        private DataSet GetResourceMonthlyData(string projectId)
        {
            if (string.IsNullOrEmpty(projectId))
            {
                return null;
            }

            string dataEngineName = "CProjectResourceMonthlyDataEngine";

            Dictionary<string, string> dataEngineInputs = new Dictionary<string, string>();
            dataEngineInputs.Add("ProjectToken", projectId);
            dataEngineInputs.Add("MappingName", _reportConfiguration.SelectMappingName);
            // The flag is passed as the lowercase text "true" or "false".
            dataEngineInputs.Add("CalculateCER", _reportConfiguration.CalculateCER ? "true": "false");
            // The whole user configuration is serialized to JSON with JsonConvert so it can travel
            // as one string input.
            dataEngineInputs.Add("UserConfiguration", JsonConvert.SerializeObject(_reportConfiguration.UserConfiguration));

            return GetDataSet(dataEngineName, dataEngineInputs, null);
        }

        /// <summary>
        /// Same pattern as GetResourceMonthlyData. It needs only the project token, and cost-object
        /// info is always turned off.
        /// </summary>
        private DataSet GetInputDiffData(string projectId)
        {
            if (string.IsNullOrEmpty(projectId))
            {
                return null;
            }

            string dataEngineName = "CProjectElementInputDiffDataEngine";

            Dictionary<string, string> dataEngineInputs = new Dictionary<string, string>();
            dataEngineInputs.Add("ProjectToken", projectId);
            dataEngineInputs.Add("AddCostObjectInfo", "false");

            return GetDataSet(dataEngineName, dataEngineInputs, null);
        }

        /// <summary>
        /// Parses the single cell and returns the elements of the array under rootName as a new
        /// list. The JObject instances are the parsed ones themselves. A table that is not one row
        /// by one column returns null. If rootName is missing, the cast yields null and the foreach
        /// throws NullReferenceException. The foreach casts each element to JObject, so a
        /// non-object element throws InvalidCastException.
        /// </summary>
        private List<JObject> ConvertJsonTableToJObjectList(DataTable jsonTable, string rootName)
        {
            if (jsonTable == null || jsonTable.Columns.Count != 1 || jsonTable.Rows.Count != 1)
            {
                return null;
            }

            JArray jArray = (JArray)JObject.Parse(jsonTable.Rows[0][0].ToString())[rootName];
            List<JObject> jObjectList = new List<JObject>();
            foreach (JObject jo in jArray)
            {
                jObjectList.Add(jo);
            }
            return jObjectList;
        }

        /// <summary>
        /// Works like ConvertJsonTableToJObjectList with the root fixed to the cost-objects key.
        /// Null, empty and non-single-cell tables all return null.
        /// </summary>
        private List<JObject> ConvertSensitivityJsonTableToJObject(DataTable jsonTable)
        {
            if (jsonTable == null || jsonTable.Rows.Count == 0)
            {
                return null;
            }

            if(jsonTable.Rows.Count != 1 || jsonTable.Columns.Count != 1)
            {
                return null;
            }

            JArray jArray = (JArray)JObject.Parse(jsonTable.Rows[0][0].ToString())[NameDefinition.JsonCostObjects];
            List<JObject> jObjectList = new List<JObject>();
            foreach (JToken jt in jArray)
            {
                jObjectList.Add((JObject)jt);
            }
            return jObjectList;
        }

        /// <summary>
        /// Rebuilds MainDataTable by expanding each resource record into one row per monthly
        /// period. It also rebuilds the resource, activity, period, row-address and sum-range
        /// indexes. When coSensitivityList is given, matching cost-object sensitivities are merged
        /// into CostObjectToSensitivitiesDict and written onto the record's labor rows.
        /// </summary>
        private void ConvertJObjectListToDataTable(List<JObject> objectList, List<JObject> coSensitivityList, Dictionary<string /*data column name*/, Type> columnToDataTypeMap)
        {
            // Empty or missing input returns before any clearing, so all earlier indexes and the
            // earlier MainDataTable stay.
            if (objectList == null || objectList.Count == 0 || columnToDataTypeMap == null || columnToDataTypeMap.Count == 0)
            {
                return;
            }

            // CostObjectToSensitivitiesDict is not cleared here.
            // Its entries from an earlier call stay.
            _reportDataSource.ResourceIdToRowAddressDict.Clear();
            _reportDataSource.RowAddressToSumRangeDict.Clear();
            _reportDataSource.ResIdToActIdDict.Clear();
            _reportDataSource.ActIdToCoIdNameDict.Clear();
            _reportDataSource.MainDataResourceIdPeriodTupleToRowIndexDict.Clear();
            _reportDataSource.MainDataResourceIdToRowsDict.Clear();

            // A new table replaces the previous one. Any DataRow held from the old table no longer
            // belongs to MainDataTable.
            _reportDataSource.MainDataTable = new DataTable();
            _reportDataSource.MainDataTable.TableName = NameDefinition.WorksheetMainData;

            foreach (KeyValuePair<string, Type> kvp in columnToDataTypeMap)
            {
                _reportDataSource.MainDataTable.Columns.Add(kvp.Key, kvp.Value);
            }

            // Row addresses start at 2 and advance by each record's period count, so a row at
            // table index n has address n + 2. Example: a first record with 3 values takes
            // addresses 2 to 4, and the next record with 12 values takes 5 to 16.
            int rowAddressToUse = 2;
            int numPeriodsPerRecord = 0;
            foreach (JObject jObject in objectList)
            {
                string costObjectId = jObject[NameDefinition.JsonCostObjectId].ToString();
                string actId = jObject[NameDefinition.JsonActivityId].ToString();
                string resId = jObject[NameDefinition.JsonResourceId].ToString();
                string costObjectName = jObject[NameDefinition.JsonCostObjectName].ToString();

                // The first activity seen for a resource wins. Later records with the same
                // resource but another activity do not change it.
                if (!_reportDataSource.ResIdToActIdDict.ContainsKey(resId))
                {
                    _reportDataSource.ResIdToActIdDict.Add(resId, actId);
                }
                // Likewise, the first cost object id and name seen for an activity is kept.
                if (!_reportDataSource.ActIdToCoIdNameDict.ContainsKey(actId))
                {
                    _reportDataSource.ActIdToCoIdNameDict.Add(actId, new Tuple<string,string>(costObjectId, costObjectName));
                }

                // Each row stores both dates unchanged. The number of rows comes from the length
                // of the values array, not from lastPeriod.
                DateTime firstPeriod = jObject[NameDefinition.JsonFirstPeriod].ToObject<DateTime>();
                DateTime lastPeriod = jObject[NameDefinition.JsonLastPeriod].ToObject<DateTime>();
                JArray values = (JArray)jObject[NameDefinition.JsonValues];
                List<double> costValues = new List<double>();
                List<double> laborValues = new List<double>();
                // Every entry in values must be an object carrying both cost and labor. Both
                // numbers are captured even though each row uses only one of them.
                foreach (JToken valueToken in values)
                {
                    JObject value = (JObject)valueToken;
                    double cost = value[NameDefinition.JsonCost].ToObject<double>();
                    double labor = value[NameDefinition.JsonLabor].ToObject<double>();
                    costValues.Add(cost);
                    laborValues.Add(labor);
                }

                // A resource counts as labor only when its type equals NameDefinition.Labor
                // exactly. Every other type, including an empty one, is treated as non-labor.
                bool isLabor = true;
                string resType = jObject[NameDefinition.JsonResourceType].ToString();
                if (resType != NameDefinition.Labor)
                {
                    isLabor = false;
                }

                // The count is taken per record. A record with an empty values array adds no rows
                // and does not move rowAddressToUse.
                numPeriodsPerRecord = costValues.Count;

                Sensitivity coSensitivity = null;
                string actName = string.Empty;
                string resName = string.Empty;
                // Activity and resource names are needed only to build the equation lookup key, so
                // they are read only when sensitivities are supplied.
                if (coSensitivityList != null)
                {
                    actName = jObject[NameDefinition.JsonActivityName].ToString();
                    resName = jObject[NameDefinition.JsonResourceName].ToString();
                    // Only the first sensitivity entry whose cost object id matches is used. Each
                    // entry must carry a cost object id, or ToString on the null token throws.
                    JObject jObjCoSens = coSensitivityList.FirstOrDefault(x => x[NameDefinition.JsonCostObjectId].ToString() == costObjectId);
                    if (jObjCoSens != null)
                    {
                        coSensitivity = Sensitivity.FromJson(jObjCoSens[NameDefinition.JsonSensitivity].ToString());
                        // Sensitivities are kept unique per cost object by their X and Y axis
                        // short names. A match from this call or an earlier call is reused instead
                        // of the freshly parsed one.
                        if (_reportDataSource.CostObjectToSensitivitiesDict.ContainsKey(costObjectId))
                        {
                            Sensitivity existingCoSens = _reportDataSource.CostObjectToSensitivitiesDict[costObjectId]
                                .FirstOrDefault(x => x.XAxisItemShortName == coSensitivity.XAxisItemShortName
                                && x.YAxisItemShortName == coSensitivity.YAxisItemShortName);
                            if (existingCoSens == null)
                            {
                                UpdateCostObjectToSensitivitiesDict(costObjectId, coSensitivity);
                            }
                            else
                            {
                                coSensitivity = existingCoSens;
                            }
                        }
                        else
                        {
                            UpdateCostObjectToSensitivitiesDict(costObjectId, coSensitivity);
                        }
                    }
                }

                // The loop emits one row per value. All rows of a record share its ids, names and
                // dates and differ only by period and amount.
                for (int i = 0; i < numPeriodsPerRecord; i++)
                {
                    DataRow newDataRow = _reportDataSource.MainDataTable.NewRow();
                    // Periods are firstPeriod plus i months. DateTime.AddMonths clamps to month
                    // end, so a first period of 31 January gives 28 or 29 February for i = 1.
                    DateTime period = firstPeriod.AddMonths(i);

                    foreach (KeyValuePair<string, Type> kvp in columnToDataTypeMap)
                    {
                        if (kvp.Key == NameDefinition.StartDate)
                        {
                            newDataRow[kvp.Key] = firstPeriod;
                        }
                        else if (kvp.Key == NameDefinition.EndDate)
                        {
                            newDataRow[kvp.Key] = lastPeriod;
                        }
                        else if (kvp.Key == NameDefinition.CostObjectID)
                        {
                            newDataRow[kvp.Key] = costObjectId;
                        }
                        else if (kvp.Key == NameDefinition.CostObject)
                        {
                            newDataRow[kvp.Key] = costObjectName;
                        }
                        else if (kvp.Key == NameDefinition.CostObjectDefinitionName)
                        {
                            // Unlike the id and name columns above, these descriptive columns
                            // receive the raw JToken, leaving conversion to the column's type.
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonCostObjectDefinitionName];
                        }
                        else if (kvp.Key == NameDefinition.CostObjectLevel)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonCostObjectLevel];
                        }
                        else if (kvp.Key == NameDefinition.ActivityID)
                        {
                            newDataRow[kvp.Key] = actId;
                        }
                        else if (kvp.Key == NameDefinition.Activity)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonActivityName];
                        }
                        else if (kvp.Key == NameDefinition.ActivityDefinitionName)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonActivityDefinitionName];
                        }
                        else if (kvp.Key == NameDefinition.ActivityDescription)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonActivityDescription];
                        }
                        else if (kvp.Key == NameDefinition.ResourceID)
                        {
                            newDataRow[kvp.Key] = resId;
                        }
                        else if (kvp.Key == NameDefinition.Resource)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceName];
                        }
                        else if (kvp.Key == NameDefinition.ResourceDefinitionName)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceDefinitionName];
                        }
                        else if (kvp.Key == NameDefinition.ResourceDescription)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceDescription];
                        }
                        else if (kvp.Key == NameDefinition.ResourceType)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonResourceType];
                        }
                        else if (kvp.Key == NameDefinition.MappingItemID)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonMappingItemId];
                        }
                        else if (kvp.Key == NameDefinition.BurdenPool)
                        {
                            newDataRow[kvp.Key] = jObject[NameDefinition.JsonWorksheetResourceName];
                        }
                        else if (kvp.Key == NameDefinition.Period)
                        {
                            newDataRow[kvp.Key] = period;
                        }
                        else if (kvp.Key == NameDefinition.Hours && isLabor)
                        {
                            newDataRow[kvp.Key] = laborValues[i];
                        }
                        else if (kvp.Key == NameDefinition.Cost && !isLabor)
                        {
                            newDataRow[kvp.Key] = costValues[i];
                        }

                        // This check sits outside the chain above and runs for every column.
                        // Sensitivity fields are written only on labor rows whose cost object had
                        // a sensitivity.
                        if (coSensitivity != null && isLabor)
                        {
                            if (kvp.Key == NameDefinition.InputName)
                            {
                                newDataRow[kvp.Key] = coSensitivity.InputName;
                            }
                            else if (kvp.Key == NameDefinition.InputDefaultValue)
                            {
                                newDataRow[kvp.Key] = coSensitivity.DefaultValue;
                            }
                            else if (kvp.Key == NameDefinition.InputValue)
                            {
                                // The input value written is the X-axis value of the sensitivity's
                                // current value.
                                newDataRow[kvp.Key] = coSensitivity.CurrentValue.XAxisValue;
                            }
                            else if (kvp.Key == NameDefinition.InputDescription)
                            {
                                newDataRow[kvp.Key] = coSensitivity.InputDescription;
                            }
                            else if (kvp.Key == NameDefinition.InputNotes)
                            {
                                newDataRow[kvp.Key] = coSensitivity.InputNotes;
                            }
                            else if (kvp.Key == NameDefinition.Equation)
                            {
                                // The equation is looked up by the X-axis item name paired with
                                // "activity:resource". For example, activity A1 and resource R1
                                // give the key (XAxisItemName, "A1:R1"). With no such key the
                                // Equation cell stays DBNull.
                                Tuple<string, string> tuple = new Tuple<string, string>(coSensitivity.XAxisItemName, actName + ":" + resName);
                                if (coSensitivity.XItemYItemToBytesDict.ContainsKey(tuple))
                                {
                                    newDataRow[kvp.Key] = coSensitivity.XItemYItemToBytesDict[tuple].LiteralEquation;
                                }
                            }
                        }
                    }

                    _reportDataSource.MainDataTable.Rows.Add(newDataRow);
                    {
                        Tuple<string, DateTime> resPeriodTuple = new Tuple<string, DateTime>(resId, period);
                        // The stored index is the new row's position, Count - 1. Add throws
                        // ArgumentException if a resource repeats a period, for example when two
                        // records for the same resource share a first month.
                        _reportDataSource.MainDataResourceIdPeriodTupleToRowIndexDict.Add(resPeriodTuple, _reportDataSource.MainDataTable.Rows.Count - 1);

                        // A resource's rows from all of its records are gathered in one list, in
                        // the order they were added.
                        if (_reportDataSource.MainDataResourceIdToRowsDict.ContainsKey(resId))
                        {
                            _reportDataSource.MainDataResourceIdToRowsDict[resId].Add(newDataRow);
                        }
                        else
                        {
                            List<DataRow> newList = new List<DataRow>();
                            newList.Add(newDataRow);
                            _reportDataSource.MainDataResourceIdToRowsDict.Add(resId, newList);
                        }
                    }
                }

                // Each row address of the record maps to the record's first and last address.
                // Example: with 12 periods starting at address 5, addresses 5 to 16 each map to
                // (5, 16).
                for (int i = 0; i < numPeriodsPerRecord; i++)
                {
                    _reportDataSource.RowAddressToSumRangeDict.Add(rowAddressToUse + i, new Tuple<int,int>(rowAddressToUse, rowAddressToUse + numPeriodsPerRecord - 1));
                }
                // The first record seen for a resource sets its address. A resource whose first
                // record has no values is mapped to the address the next record will start at.
                if (!_reportDataSource.ResourceIdToRowAddressDict.ContainsKey(resId))
                {
                    _reportDataSource.ResourceIdToRowAddressDict.Add(resId, rowAddressToUse);
                }
                rowAddressToUse += numPeriodsPerRecord;
            }
        }
    }
}
