/*
 * Holds the state of one loaded project: the DataTables built from it, the SpreadsheetGear
 * workbook they are written to, and lookup dictionaries that map ids, periods and rows to each
 * other and to sheet addresses. Table properties are settable and stay null until loaded, while
 * the lookups and ProjectProperties are get-only and emptied in place. IsDataSourceNull gates
 * reporting on MainDataTable alone. Clear resets everything, including a fresh workbook, so
 * another project can be loaded into the same object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using SpreadsheetGear;
using static TrueBOE.Model.Global;

namespace TrueBOE.Model
{
    /// <summary>
    /// The data of one loaded project: the tables built from the TruePlanning grids, the workbook
    /// they are written to, and the lookups between ids, rows and sheet addresses.
    /// </summary>
    public class ReportDataSource
    {
        public string ProjectFileName { get; set; } = string.Empty;
        public string SystemCostObjectName { get; set; } = string.Empty;
        public string ResourceMappingWorksheetName { get; set; } = string.Empty;
        public ProjectProperties ProjectProperties { get; } = new ProjectProperties();
        /// <summary>
        /// Created empty by SpreadsheetGear's Factory at construction and again on Clear, so it is
        /// null only if a caller sets it so.
        /// </summary>
        public IWorkbook Workbook { get; set; } = Factory.GetWorkbook();

        public DataTable MainDataTable { get; set; }
        public DataTable PBSDataTable { get; set; }
        public DataTable DirectRatesDataTable { get; set; }
        public DataTable BurdenRatesDataTable { get; set; }
        public DataTable ResourceMappingDataTable { get; set; }
        public DataTable ResourceMappingReportData { get; set; }
        public DataTable ActivityMappingReportData { get; set; }
        public DataTable InputDiffDataTable { get; set; }
        public DataTable WorksheetSetsDataTable { get; set; }
        /// <summary>
        /// Unlike the single tables, the CER tables are gathered in a set that starts empty rather
        /// than null.
        /// </summary>
        public DataSet CERDataSet { get; set; } = new DataSet();

        public Dictionary<Tuple<string, string>, string> DirectRatesDict { get; } = new Dictionary<Tuple<string, string>, string>();
        public Dictionary<Tuple<string, string, string, int>, string> BurdenRatesDict { get; } = new Dictionary<Tuple<string, string, string, int>, string>();
        public Dictionary<string, ColumnIndexName> MainDataColumnAddressDict { get; } = new Dictionary<string, ColumnIndexName>();
        public Dictionary<string, ColumnIndexName> ResourceMappingDataColumnAddressDict { get; } = new Dictionary<string, ColumnIndexName>();
        /// <summary>
        /// Finds the main data row index of a resource in a given period.
        /// </summary>
        public Dictionary<Tuple<string, DateTime>, int> MainDataResourceIdPeriodTupleToRowIndexDict { get; } = new Dictionary<Tuple<string, DateTime>, int>();
        public Dictionary<string, List<DataRow>> MainDataResourceIdToRowsDict { get; } = new Dictionary<string, List<DataRow>>();
        public Dictionary<string, List<DataRow>> ResourceMappingDataMappingItemIdToRowsDict { get; } = new Dictionary<string, List<DataRow>>();
        public Dictionary<Tuple<string, string>, DataRow> ResourceMappingDataMappingItemIdResourceIdTupleToRowDict { get; } = new Dictionary<Tuple<string, string>, DataRow>();
        /// <summary>
        /// Start and end row records per activity and resource pair, and below, per activity alone.
        /// </summary>
        public Dictionary<Tuple<string, string>, StartEndRow> ActivityIdResourceIdToRowIndexesDict { get; } = new Dictionary<Tuple<string, string>, StartEndRow>();
        public Dictionary<string, StartEndRow> ActivityIdToRowIndexesDict { get; } = new Dictionary<string, StartEndRow>();
        public Dictionary<int, Tuple<int, int>> RowAddressToSumRangeDict { get; } = new Dictionary<int, Tuple<int, int>>();
        public Dictionary<string, int> ResourceIdToRowAddressDict { get; } = new Dictionary<string, int>();
        public Dictionary<string, string> ResIdToActIdDict { get; } = new Dictionary<string, string>();
        public Dictionary<string, Tuple<string, string>> ActIdToCoIdNameDict { get; } = new Dictionary<string, Tuple<string, string>>();
        public Dictionary<string, string> CoIdToFirstLevelCoIdDict { get; } = new Dictionary<string, string>();
        /// <summary>First-level item id to its name.</summary>
        public Dictionary<string, string> FirstLevelItems { get; } = new Dictionary<string, string>();
        public Dictionary<string, WBSActResRows> WBSActToResDict { get; } = new Dictionary<string, WBSActResRows>();
        public Dictionary<string, List<Sensitivity>> CostObjectToSensitivitiesDict { get; } = new Dictionary<string, List<Sensitivity>>();

        /// <summary>No report can be made before the main data is loaded.</summary>
        public bool IsDataSourceNull()
        {
            return MainDataTable == null;
        }

        /// <summary>The tables that get sheets of their own first, in sheet order.</summary>
        public List<DataTable> GetPrimaryDataTables()
        {
            var tables = new List<DataTable>();
            // Order is direct rates, burden rates, then main data. Tables not yet loaded are
            // skipped, so the list may hold fewer than three tables or none.
            foreach (DataTable table in new[] { DirectRatesDataTable, BurdenRatesDataTable, MainDataTable })
            {
                if (table != null)
                {
                    tables.Add(table);
                }
            }
            return tables;
        }

        public IWorksheet GetWorksheet(string worksheetName)
        {
            // Returns null when there is no workbook instead of throwing.
            return Workbook == null ? null : Workbook.Worksheets[worksheetName];
        }

        public void ClearDataTables()
        {
            // Dropping MainDataTable makes IsDataSourceNull true, so no report can run until the
            // data is loaded again.
            MainDataTable = null;
            PBSDataTable = null;
            DirectRatesDataTable = null;
            BurdenRatesDataTable = null;
            ResourceMappingDataTable = null;
            ResourceMappingReportData = null;
            ActivityMappingReportData = null;
            InputDiffDataTable = null;
            WorksheetSetsDataTable = null;
            // A new empty set rather than null, so CERDataSet stays usable after a clear.
            CERDataSet = new DataSet();
        }

        /// <summary>Forgets the loaded project: its tables, lookups and sheets.</summary>
        public void Clear()
        {
            // Tables go first, then names, properties, the workbook and every lookup dictionary,
            // so no id or row index from the previous project remains.
            ClearDataTables();
            ProjectFileName = string.Empty;
            SystemCostObjectName = string.Empty;
            ResourceMappingWorksheetName = string.Empty;
            ProjectProperties.Clear();
            // The old workbook is replaced rather than emptied, so sheets written for the previous
            // project go with it.
            Workbook = Factory.GetWorkbook();
            DirectRatesDict.Clear();
            BurdenRatesDict.Clear();
            MainDataColumnAddressDict.Clear();
            ResourceMappingDataColumnAddressDict.Clear();
            MainDataResourceIdPeriodTupleToRowIndexDict.Clear();
            MainDataResourceIdToRowsDict.Clear();
            ResourceMappingDataMappingItemIdToRowsDict.Clear();
            ResourceMappingDataMappingItemIdResourceIdTupleToRowDict.Clear();
            ActivityIdResourceIdToRowIndexesDict.Clear();
            ActivityIdToRowIndexesDict.Clear();
            RowAddressToSumRangeDict.Clear();
            ResourceIdToRowAddressDict.Clear();
            ResIdToActIdDict.Clear();
            ActIdToCoIdNameDict.Clear();
            CoIdToFirstLevelCoIdDict.Clear();
            FirstLevelItems.Clear();
            WBSActToResDict.Clear();
            CostObjectToSensitivitiesDict.Clear();
        }
    }
}
