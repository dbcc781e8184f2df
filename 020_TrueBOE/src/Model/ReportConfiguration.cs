/*
 * Holds the settings of one report run, the column schemas (column name to .NET type) of every
 * table built for it, and the report tables' column-to-caption maps. Most schemas are fixed when
 * the object is created. The main data schema and the two resource report tables are rebuilt by
 * methods that read CalculateCER, UserConfiguration.Options and CurrencySymbol, so they reflect
 * those values only as of their last call. The constructor runs both builders once with the
 * defaults, when CalculateCER is still false, so callers that change these settings must call the
 * matching Create method again. Two static helpers build the repeated CER schemas from shared
 * column lists.
 */
using System;
using System.Collections.Generic;

namespace TrueBOE.Model
{
    /// <summary>
    /// What a report run is built from: the user's configuration, the chosen data source, mapping
    /// and report file, and the columns (with their data types or captions) of every table the
    /// engines make.
    /// </summary>
    public class ReportConfiguration
    {
        /// <summary>
        /// Its Options decide which cost columns the resource report tables get. Replacing this
        /// object or changing its options has no effect on those tables until
        /// CreateReportTableResourcesColumnDict runs again.
        /// </summary>
        public UserConfiguration UserConfiguration { get; set; } = new UserConfiguration();
        public string DataSource { get; set; } = string.Empty;
        /// <summary>
        /// Get-only, so callers fill and clear this list in place rather than replacing it.
        /// </summary>
        public List<string> MappingNames { get; } = new List<string>();
        /// <summary>The mapping chosen in the data source view; the user configuration keeps its own copy.</summary>
        public string SelectMappingName { get; set; } = string.Empty;
        public string ReportPath { get; set; } = string.Empty;
        public string ReportName { get; set; } = string.Empty;
        /// <summary>
        /// The unit written into the labor, material, ODC and total captions of the resource
        /// tables. Those captions keep the symbol from the last
        /// CreateReportTableResourcesColumnDict call, so a later change needs that call too.
        /// </summary>
        public string CurrencySymbol { get; set; } = "$";
        /// <summary>Set when a change needs the data loaded again before the next report.</summary>
        public bool Rerun { get; set; }
        /// <summary>Set by Create: the data is loaded with the CER columns and their calculation.</summary>
        public bool CalculateCER { get; set; }
        /// <summary>Activity rows of the same name are summed into one row in the report.</summary>
        public bool GroupByName { get; set; } = true;

        /// <summary>
        /// Starts empty and is filled by CreateMainDataColumnToDataTypeDict from the constructor.
        /// Its content depends on the value CalculateCER had when it was last built.
        /// </summary>
        public Dictionary<string, Type> MainDataColumnToDataTypeDict { get; } = new Dictionary<string, Type>();
        /// <summary>
        /// Column types of the cost object table; only the level is numeric.
        /// </summary>
        public Dictionary<string, Type> PBSDataColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.CostObjectLevel, typeof(int) },
            { NameDefinition.CostObjectID, typeof(string) },
            { NameDefinition.CostObject, typeof(string) },
            { NameDefinition.CostObjectDefinitionName, typeof(string) },
        };
        /// <summary>
        /// Ids and names are strings, the two dates are DateTime, and the assigned percentage,
        /// labor and cost are double.
        /// </summary>
        public Dictionary<string, Type> ResourceMappingDataColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.MappingItemID, typeof(string) },
            { NameDefinition.MappingItemName, typeof(string) },
            { NameDefinition.MappingItemIndent, typeof(int) },
            { NameDefinition.ResourceID, typeof(string) },
            { NameDefinition.ResourceName, typeof(string) },
            { NameDefinition.ResourceType, typeof(string) },
            { NameDefinition.DistributionType, typeof(string) },
            { NameDefinition.ActivityID, typeof(string) },
            { NameDefinition.ActivityName, typeof(string) },
            { NameDefinition.CostObjectID, typeof(string) },
            { NameDefinition.CostObjectName, typeof(string) },
            { NameDefinition.FirstLevelCostObjectID, typeof(string) },
            { NameDefinition.FirstLevelCostObjectName, typeof(string) },
            { NameDefinition.WorksheetSetName, typeof(string) },
            { NameDefinition.WorksheetCOName, typeof(string) },
            { NameDefinition.WorksheetActName, typeof(string) },
            { NameDefinition.WorksheetResName, typeof(string) },
            { NameDefinition.StartDate, typeof(DateTime) },
            { NameDefinition.EndDate, typeof(DateTime) },
            { NameDefinition.PercentageAssigned, typeof(double) },
            { NameDefinition.Labor, typeof(double) },
            { NameDefinition.Cost, typeof(double) },
        };
        /// <summary>
        /// Activity mapping has no resource or date columns and adds PercentageOfTotal, which the
        /// activity report table also shows.
        /// </summary>
        public Dictionary<string, Type> ActivityMappingDataColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.MappingItemID, typeof(string) },
            { NameDefinition.MappingItemName, typeof(string) },
            { NameDefinition.ActivityID, typeof(string) },
            { NameDefinition.ActivityName, typeof(string) },
            { NameDefinition.FirstLevelCostObjectID, typeof(string) },
            { NameDefinition.FirstLevelCostObjectName, typeof(string) },
            { NameDefinition.PercentageAssigned, typeof(double) },
            { NameDefinition.PercentageOfTotal, typeof(double) },
            { NameDefinition.Labor, typeof(double) },
            { NameDefinition.Cost, typeof(double) },
        };
        /// <summary>
        /// All three burden-rate columns are text, including the input column.
        /// </summary>
        public Dictionary<string, Type> BurdenRatesColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.ResourceID, typeof(string) },
            { NameDefinition.WorksheetResourceName, typeof(string) },
            { NameDefinition.WorksheetResourceInput, typeof(string) },
        };
        /// <summary>
        /// Only the unit cost is numeric, and WS_EBY is a date.
        /// </summary>
        public Dictionary<string, Type> WorksheetSetDataColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.WS_Worksheet, typeof(string) },
            { NameDefinition.WS_CostObject, typeof(string) },
            { NameDefinition.WS_Activity, typeof(string) },
            { NameDefinition.WS_Resource, typeof(string) },
            { NameDefinition.WS_ResourceType, typeof(string) },
            { NameDefinition.WS_UnitCost, typeof(double) },
            { NameDefinition.WS_EBY, typeof(DateTime) },
        };
        /// <summary>
        /// The two CER info schemas differ only in their key column: the cost object definition
        /// name for types and the cost object id for single objects. ItemColumns appends the same
        /// five item name columns to either key.
        /// </summary>
        public Dictionary<string, Type> CERInfoForCostObjectTypesColumnToDataTypeDict { get; } = ItemColumns(NameDefinition.CostObjectDefinitionName);
        public Dictionary<string, Type> CERInfoForCostObjectsColumnToDataTypeDict { get; } = ItemColumns(NameDefinition.CostObjectID);
        /// <summary>
        /// Selection schemas begin with their key columns in the order passed, followed by the
        /// input name and the X and Y axis item names. For cost object types, the only key is the
        /// definition name.
        /// </summary>
        public Dictionary<string, Type> CERSelectionForCostObjectTypesColumnToDataTypeDict { get; } = SelectionColumns(NameDefinition.CostObjectDefinitionName);
        /// <summary>
        /// For single cost objects, four string keys come before the shared selection columns: the
        /// mapping item, the cost object id, its definition name and its name.
        /// </summary>
        public Dictionary<string, Type> CERSelectionForCostObjectsColumnToDataTypeDict { get; } =
            SelectionColumns(NameDefinition.MappingItemID, NameDefinition.CostObjectID, NameDefinition.CostObjectDefinitionName, NameDefinition.CostObjectName);
        public Dictionary<string, Type> CERSelectionsFindingDataColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.FindingContentID, typeof(string) },
            { NameDefinition.FindingData, typeof(string) },
        };
        /// <summary>The columns of the CER grid of the per-WBS-item selection view.</summary>
        public Dictionary<string, Type> CERColumnToDataTypeDict { get; } =
            SelectionColumns(NameDefinition.MappingItemID, NameDefinition.MappingItemName, NameDefinition.CostObjectID, NameDefinition.CostObjectDefinitionName, NameDefinition.CostObjectName);
        /// <summary>
        /// Default and current values are numeric; name and notes are text.
        /// </summary>
        public Dictionary<string, Type> CostDriverColumnToDataTypeDict { get; } = new Dictionary<string, Type>
        {
            { NameDefinition.Name, typeof(string) },
            { NameDefinition.DefaultValue, typeof(double) },
            { NameDefinition.Value, typeof(double) },
            { NameDefinition.Notes, typeof(string) },
        };

        /// <summary>Report tables: source column to caption, in the order they are shown.</summary>
        public Dictionary<string, string> ReportTableActivityColumnDict { get; } = new Dictionary<string, string>
        {
            { NameDefinition.ActivityID, NameDefinition.ActivityID },
            { NameDefinition.ActivityName, NameDefinition.ActivityName },
            { NameDefinition.Labor, NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours) },
            { NameDefinition.PercentageOfTotal, NameDefinition.PercentageOfTotal },
        };
        /// <summary>
        /// Filled by CreateReportTableResourcesColumnDict. Keys and captions are equal, so a
        /// caption that includes the currency symbol also serves as the source column name.
        /// </summary>
        public Dictionary<string, string> ReportTableResourcesColumnDict { get; } = new Dictionary<string, string>();
        /// <summary>
        /// Has no builder of its own: it is refilled only inside
        /// CreateReportTableResourcesColumnDict, after the resource table has been filled.
        /// </summary>
        public Dictionary<string, string> ReportTableResourceByYearColumnDict { get; } = new Dictionary<string, string>();
        /// <summary>
        /// This table renames two source columns: CostObjectName is shown as CostObject and
        /// InputName as Input. The other captions equal their keys.
        /// </summary>
        public Dictionary<string, string> ReportTableInputDiffColumnDict { get; } = new Dictionary<string, string>
        {
            { NameDefinition.Row, NameDefinition.Row },
            { NameDefinition.CostObjectName, NameDefinition.CostObject },
            { NameDefinition.InputName, NameDefinition.Input },
            { NameDefinition.DefaultValue, NameDefinition.DefaultValue },
            { NameDefinition.DefaultUnits, NameDefinition.DefaultUnits },
            { NameDefinition.Value, NameDefinition.Value },
            { NameDefinition.Units, NameDefinition.Units },
            { NameDefinition.Notes, NameDefinition.Notes },
        };

        public ReportConfiguration()
        {
            // Both builders run here with default settings. CalculateCER is still false, so no CER
            // columns are added, and the option flags come from a fresh UserConfiguration.
            CreateMainDataColumnToDataTypeDict();
            CreateReportTableResourcesColumnDict();
        }

        /// <summary>The CER columns are in the main data only when the CERs are calculated.</summary>
        public bool HasCERColumns()
        {
            return CalculateCER;
        }

        /// <summary>The hours that costs are computed from: the CER's calculated hours where there are CER columns.</summary>
        public string GetHoursColumnName()
        {
            // Example: with CalculateCER true this returns the CalculatedHours column name, which
            // exists in the main data schema only in that case; otherwise it returns the plain
            // Hours column.
            return HasCERColumns() ? NameDefinition.CalculatedHours : NameDefinition.Hours;
        }

        public void CreateMainDataColumnToDataTypeDict()
        {
            // Clearing first lets the method be called again after CalculateCER changes; without
            // it, the Add calls below would throw on keys already present.
            MainDataColumnToDataTypeDict.Clear();
            // Identity, hierarchy and description columns of the cost object, activity and
            // resource are all text.
            foreach (string column in new[] { NameDefinition.CostObjectID, NameDefinition.CostObject, NameDefinition.CostObjectDefinitionName, NameDefinition.CostObjectLevel,
                NameDefinition.MappingItemID, NameDefinition.ActivityID, NameDefinition.Activity, NameDefinition.ActivityDefinitionName, NameDefinition.ActivityDescription,
                NameDefinition.ResourceID, NameDefinition.Resource, NameDefinition.ResourceDefinitionName, NameDefinition.ResourceDescription, NameDefinition.ResourceType,
                NameDefinition.BurdenPool })
            {
                MainDataColumnToDataTypeDict.Add(column, typeof(string));
            }
            // Period is typed as a date alongside the start and end dates, and Hours and Cost are
            // the base numeric measures.
            MainDataColumnToDataTypeDict.Add(NameDefinition.StartDate, typeof(DateTime));
            MainDataColumnToDataTypeDict.Add(NameDefinition.EndDate, typeof(DateTime));
            MainDataColumnToDataTypeDict.Add(NameDefinition.Period, typeof(DateTime));
            MainDataColumnToDataTypeDict.Add(NameDefinition.Hours, typeof(double));
            MainDataColumnToDataTypeDict.Add(NameDefinition.Cost, typeof(double));
            // The seven CER columns (the input's text fields, its default and set values, the
            // equation and the hours it yields) go in before the cost breakdown. The schema
            // therefore has 31 columns without them and 38 with them.
            if (HasCERColumns())
            {
                MainDataColumnToDataTypeDict.Add(NameDefinition.InputName, typeof(string));
                MainDataColumnToDataTypeDict.Add(NameDefinition.InputDescription, typeof(string));
                MainDataColumnToDataTypeDict.Add(NameDefinition.InputNotes, typeof(string));
                MainDataColumnToDataTypeDict.Add(NameDefinition.InputDefaultValue, typeof(double));
                MainDataColumnToDataTypeDict.Add(NameDefinition.InputValue, typeof(double));
                MainDataColumnToDataTypeDict.Add(NameDefinition.Equation, typeof(string));
                MainDataColumnToDataTypeDict.Add(NameDefinition.CalculatedHours, typeof(double));
            }
            // The cost breakdown, from FTE to TotalCost, comes last and is all numeric.
            foreach (string column in new[] { NameDefinition.FTE, NameDefinition.DirectCost, NameDefinition.FringeCost, NameDefinition.OverheadCost, NameDefinition.OvertimeCost,
                NameDefinition.MaterialBurdenCost, NameDefinition.SubtotalCost, NameDefinition.GA, NameDefinition.COM, NameDefinition.FeeOrProfit, NameDefinition.TotalCost })
            {
                MainDataColumnToDataTypeDict.Add(column, typeof(double));
            }
        }

        /// <summary>The resource tables show labor and total cost only where the options ask for them.</summary>
        public void CreateReportTableResourcesColumnDict()
        {
            // Clearing both tables first makes the method repeatable after an option or currency
            // change; otherwise Add would throw on duplicate keys.
            ReportTableResourcesColumnDict.Clear();
            ReportTableResourcesColumnDict.Add(NameDefinition.ResourceID, NameDefinition.ResourceID);
            ReportTableResourcesColumnDict.Add(NameDefinition.Resource, NameDefinition.Resource);
            ReportTableResourcesColumnDict.Add(NameDefinition.DistributionType, NameDefinition.DistributionType);
            // The hours column is always present, and its key and caption are the same string, as
            // for every later unit column.
            string hours = NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours);
            ReportTableResourcesColumnDict.Add(hours, hours);
            // Labor cost and total cost are optional, while material and ODC always appear,
            // between those two.
            if (UserConfiguration.Options.ShowLaborCost)
            {
                string labor = NameDefinition.GetItemWithUnit(NameDefinition.Labor, CurrencySymbol);
                ReportTableResourcesColumnDict.Add(labor, labor);
            }
            string material = NameDefinition.GetItemWithUnit(NameDefinition.Material, CurrencySymbol);
            ReportTableResourcesColumnDict.Add(material, material);
            string odc = NameDefinition.GetItemWithUnit(NameDefinition.ODC, CurrencySymbol);
            ReportTableResourcesColumnDict.Add(odc, odc);
            if (UserConfiguration.Options.ShowTotalCost)
            {
                string total = NameDefinition.GetItemWithUnit(NameDefinition.Total, CurrencySymbol);
                ReportTableResourcesColumnDict.Add(total, total);
            }

            // Example: with ShowLaborCost off and ShowTotalCost on, the resource table gets seven
            // columns (ResourceID, Resource, DistributionType, hours, material, ODC, total). This
            // by-year table then gets ResourceID, PeriodYear captioned as FiscalYear, then hours,
            // material, ODC and total.
            ReportTableResourceByYearColumnDict.Clear();
            ReportTableResourceByYearColumnDict.Add(NameDefinition.ResourceID, NameDefinition.ResourceID);
            ReportTableResourceByYearColumnDict.Add(NameDefinition.PeriodYear, NameDefinition.FiscalYear);
            // Copies every unit column of the resource table in its enumeration order, skipping
            // the three identity columns, so the by-year table follows the same options and
            // currency. This loop must run after the resource table is filled.
            foreach (KeyValuePair<string, string> kvp in ReportTableResourcesColumnDict)
            {
                if (kvp.Key != NameDefinition.ResourceID && kvp.Key != NameDefinition.Resource && kvp.Key != NameDefinition.DistributionType)
                {
                    ReportTableResourceByYearColumnDict.Add(kvp.Key, kvp.Value);
                }
            }
        }

        /// <summary>
        /// Returns a new dictionary on each call, so every property owns its own schema: the key
        /// column first, then five item name columns, all strings.
        /// </summary>
        private static Dictionary<string, Type> ItemColumns(string keyColumn)
        {
            var columns = new Dictionary<string, Type> { { keyColumn, typeof(string) } };
            foreach (string column in new[] { NameDefinition.ItemName, NameDefinition.ItemShortName, NameDefinition.ItemGroupName, NameDefinition.ItemGroupShortName, NameDefinition.ItemFullName })
            {
                columns.Add(column, typeof(string));
            }
            return columns;
        }

        /// <summary>
        /// Also returns a new dictionary on each call: key columns in argument order, then nine
        /// shared selection columns. Add throws if a key column repeats or matches one of the
        /// shared names.
        /// </summary>
        private static Dictionary<string, Type> SelectionColumns(params string[] keyColumns)
        {
            var columns = new Dictionary<string, Type>();
            foreach (string column in keyColumns)
            {
                columns.Add(column, typeof(string));
            }
            foreach (string column in new[] { NameDefinition.InputName, NameDefinition.XAxisItemName, NameDefinition.XAxisItemShortName, NameDefinition.XAxisItemGroupName,
                NameDefinition.XAxisItemGroupShortName, NameDefinition.YAxisItemName, NameDefinition.YAxisItemShortName, NameDefinition.YAxisItemGroupName, NameDefinition.YAxisItemGroupShortName })
            {
                columns.Add(column, typeof(string));
            }
            return columns;
        }
    }
}
