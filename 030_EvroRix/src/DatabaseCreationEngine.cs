using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using Newtonsoft.Json;
using ValvoVex;
using ValvoVex.Model;
using ValvoVex.Engine.SQLite;
using ValvoVex.Engine.Base;

namespace EvroRix
{
    /// <summary>
    /// Used for saving current EvroRix workspace to a (.tfdb) database file
    /// </summary>
    public class DatabaseCreationEngine
    {
        #region fields
        /// <summary>
        /// SQL Engine
        /// </summary>
        private SQLiteDBEngine _sqliteEngine;

        /// <summary>
        /// Finding objects
        /// </summary>
        private Findings _findings;

        /// <summary>
        /// File name  (with path) of the database file (.tfdb) to create
        /// </summary>
        private string _fullDatabaseFileName;
        #endregion fields

        #region constructors
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="findings"></param>
        /// <param name="fullDatabaseFileName"></param>
        public DatabaseCreationEngine(Findings findings, string fullDatabaseFileName)
        {
            _sqliteEngine = new SQLiteDBEngine();
            _findings = findings;
            _fullDatabaseFileName = fullDatabaseFileName;
        }
        #endregion constructors

        #region methods
        /// <summary>
        /// Generate database (.tfdb) file that consists of 4 constant tables:
        ///     1. DataSource
        ///     2. Tags
        ///     3.Findings
        ///     4. FindingContents
        ///     
        /// also append the database information to the dataset database
        /// </summary>
        /// <param name="dt"></param>
        public void SaveFindingsToDatabase(DataTable dt)
        {
            // No findings to save so return
            if (_findings == null || _findings.Count == 0 || String.IsNullOrEmpty(_fullDatabaseFileName)) return;

            // step 1: get the database name and file path to create it
            string fileName = Path.GetFileNameWithoutExtension(_fullDatabaseFileName);
            string filePath = Path.GetFullPath(_fullDatabaseFileName);

            // step 2: Create DataTable objects
            DataTable dataSourceTable = CreateDataSourceTable(dt);
            // The tags table keeps only its structure; nothing fills it before saving.
            DataTable tagsTable = Globals.CreateTagsTableStructure();
            DataTable findingTable = Globals.CreateFindingTableStructure();
            DataTable findingContentsTable = Globals.CreateFindingContentsTableStructure();
            // The findings tables are filled before any database is opened.
            CreateFindingsAndFindingContentsTable(ref findingTable, ref findingContentsTable);

            // step 3: get a handle on the Dataset database (connect and create the table if it does not exist)
            _sqliteEngine.ConnectDatabase(Globals.DATABASE_NAME_DATASET, GetEvroRixDataSetConnectionString());
            // The dataset catalogue is shared across saves, so its table is created only when
            // missing.
            if (!_sqliteEngine.TableExists(Globals.DATABASE_NAME_DATASET, Globals.DATATABLE_FIELD_DATASET))
            {
                DataTable dataSetTable = Globals.CreateDataSetTableStructure();
                _sqliteEngine.CreateTable(Globals.DATABASE_NAME_DATASET, dataSetTable, Globals.CreateDataSetDBTableColDefs(), true);
            }

            // step 4: check if the user database already exists in the file system; if so delete it
            if (_sqliteEngine.DoesDatabaseExist(fileName, filePath))
            {
                _sqliteEngine.DeleteDatabase(fileName, filePath);
            }
       
            // step 5: create user database and properly named tables to store the findings and datasource
            _sqliteEngine.CreateDatabase(fileName, filePath);
            _sqliteEngine.CreateTable(fileName, dataSourceTable, Globals.CreateDataSourceDBTableColDefs(), false);
            _sqliteEngine.CreateTable(fileName, tagsTable, Globals.CreateTagsDBTableColDefs(), false);
            _sqliteEngine.CreateTable(fileName, findingTable, Globals.CreateFindingsDBTableColDefs(), true);
            _sqliteEngine.CreateTable(fileName, findingContentsTable, Globals.CreateFindingContentsDBTableColDefs(), true);

            // step 6: create the database in the dataset database and disconnect both databases
            AddDatabaseToDataSet(fileName);
            _sqliteEngine.DisconnectDatabase(fileName);
            _sqliteEngine.DisconnectDatabase(Globals.DATABASE_NAME_DATASET);
        }

        /// <summary>
        /// Create datasource table from a copy of the original table.
        /// </summary>
        /// <param name="srcTable"></param>
        /// <returns></returns>
        private DataTable CreateDataSourceTable(DataTable srcTable)
        {
            // just to ensure that nothings null before doing the work below
            if (srcTable == null) return null;

            // Now create and return the database-ready data table
            var dsTable = srcTable.Copy();

            // clear our primary key first
            dsTable.PrimaryKey = null;

            // Keep the UNC hierarchy information in the column names.
            foreach (DataColumn col in dsTable.Columns)
            {
                // Renames happen on the copy, so the workspace table keeps its own column names.
                col.ColumnName = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(col.ColumnName, false);                
            }

            // the Id column is auto-increment so remove it if it exist already
            if (dsTable.Columns.Contains("Id")) dsTable.Columns.Remove("Id");

            // the DataSourceId is always generated
            if (dsTable.Columns.Contains("DataSourceId")) dsTable.Columns.Remove("DataSourceId");
            // Any incoming DataSourceId is dropped and re-added as a string column at ordinal 0.
            // Clearing the primary key above lets Id and DataSourceId be removed even when they
            // were key columns.
            dsTable.Columns.Add("DataSourceId", typeof(string)).SetOrdinal(0);

            // populate the DataSourceId column with guids
            foreach (DataRow row in dsTable.Rows)
            {
                // Every row gets a new GUID, so saving the same data twice yields different ids.
                row["DataSourceId"] = Guid.NewGuid().ToString();
            }

            // Finally return the newly created datasource table.
            dsTable.TableName = "DataSource";
            // The fixed name "DataSource" is the table name used in the database.
            return dsTable;
        }

        /// <summary>
        /// This method creates the findings and finding content datatables
        /// </summary>
        /// <param name="findingsTable"></param>
        /// <param name="findingContentsTable"></param>
        private void CreateFindingsAndFindingContentsTable(ref DataTable findingsTable, ref DataTable findingContentsTable)
        {
            foreach (var finding in _findings)
            {
                var findingRow = findingsTable.NewRow();
                // This id links each finding to its content rows.
                var findingId = Guid.NewGuid().ToString();
                findingRow["FindingId"] = findingId;
                findingRow["Name"] = finding.Name;
                findingRow["Observations"] = finding.Observations;
                findingRow["Description"] = finding.Description;
                // FilterConditions is dereferenced without a check, so every finding needs it set.
                findingRow["FilterConditions"] = finding.FilterConditions.ToDatabaseString();
                findingsTable.Rows.Add(findingRow);

                // DisplayOrder starts at 0 and restarts for each finding, following the order of
                // FindingContents.
                var findingContentCounter = 0;
                foreach (FindingContent findingContent in finding.FindingContents.Values)
                {
                    var findingContentRow = findingContentsTable.NewRow();
                    findingContentRow["FindingContentId"] = Guid.NewGuid().ToString();
                    findingContentRow["FindingId"] = findingId;
                    findingContentRow["Name"] = findingContent.Name;
                    findingContentRow["DisplayOrder"] = findingContentCounter;
                    findingContentRow["Method"] = findingContent.Method;
                    findingContentRow["Type"] = findingContent.Type;
                    findingContentRow["ColumnName"] = findingContent.ColumnName;            
                    findingContentRow["Kind"] = findingContent.Kind;
                    findingContentRow["Value"] = findingContent.Value;
                    // Statistics are looked up by label in the distribution table, so these labels
                    // must match the labels in that table exactly.
                    findingContentRow["Min"] = GetStatisticCell(findingContent.DistributionDataTable, "Min");
                    findingContentRow["Max"] = GetStatisticCell(findingContent.DistributionDataTable, "Max");
                    findingContentRow["25Percent"] = GetStatisticCell(findingContent.DistributionDataTable, "25%");
                    findingContentRow["75Percent"] = GetStatisticCell(findingContent.DistributionDataTable, "75%");
                    findingContentRow["Mean"] = GetStatisticCell(findingContent.DistributionDataTable, "Mean");
                    findingContentRow["Median"] = GetStatisticCell(findingContent.DistributionDataTable, "Median");
                    findingContentRow["Mode"] = GetStatisticCell(findingContent.DistributionDataTable, "Mode");
                    findingContentRow["StandardDev"] = GetStatisticCell(findingContent.DistributionDataTable, "Standard Deviation");
                    findingContentRow["CV"] = GetStatisticCell(findingContent.DistributionDataTable, "Coefficient of Variation");
                    // The null values below are not assigned, so those cells keep the column's
                    // default value.
                    if (findingContent.RSquare != null) findingContentRow["RSquare"] = (double)findingContent.RSquare;
                    if (findingContent.StdEOrStdD != null) findingContentRow["StandardError"] = (double)findingContent.StdEOrStdD;
                    if (findingContent.Optimistic != null) findingContentRow["Optimistic"] = (double)findingContent.Optimistic;
                    if (findingContent.Pessimistic != null) findingContentRow["Pessimistic"] = (double)findingContent.Pessimistic;
                    findingContentsTable.Rows.Add(findingContentRow);
                    findingContentCounter += 1;
                }
            }
        }

        /// <summary>
        /// The statistic's value for a finding content row; a statistic the distribution table
        /// lacks is stored as DBNull, an empty cell.
        /// </summary>
        private static object GetStatisticCell(DataTable distributionDataTable, string statisticsName)
        {
            return FindingValidationEngine.GetStatisticValue(distributionDataTable, statisticsName) ?? (object)DBNull.Value;
        }

        /// <summary>
        /// Add the user database to the dataset (reference) database
        /// </summary>
        /// <param name="databaseFileName"></param>
        private void AddDatabaseToDataSet(string databaseFileName)
        {
            // Step 1: set some values for the row to add to the EvroRix DataSet database
            var datasetId = Guid.NewGuid().ToString();
            // Single quotes are doubled so the value stays inside its quoted SQL literal. For
            // example, a'b becomes a''b.
            var name = databaseFileName.Replace("'", "''");
            var description = string.Empty;
            var tags = string.Empty;
            var databaseType = Globals.DATABASE_TYPE_SQLITE;
            // The stored connection string uses the path as it was passed in, not the GetFullPath
            // result, so a relative path stays relative.
            var connectionString = ("DataSource = " + _fullDatabaseFileName).Replace("'", "''");

            // Step 2: connect the EvroRix dataset database and add the rows
            _sqliteEngine.ConnectDatabase(Globals.DATABASE_NAME_DATASET, GetEvroRixDataSetConnectionString());
            // Values are placed inside quoted literals, and only name and connectionString are
            // escaped above.
            var cmdText = "INSERT INTO " + Globals.DATATABLE_NAME_DATASET + " ([DataSetId], [Name], [Description], [Tags], [DatabaseType], [ConnectionString] ) " +
                                                                          "VALUES ('" + datasetId + "', '" + name + "', '" + description + "', '" + tags + "', '" + databaseType + "', '" + connectionString + "')";
            _sqliteEngine.ExecuteNonQuery(Globals.DATABASE_NAME_DATASET, cmdText);
        }

        /// <summary>
        /// Return the connection string of the dataset database
        /// </summary>
        /// <returns></returns>
        private string GetEvroRixDataSetConnectionString()
        {
            // DATABASE_NAME_DATASET is both the connection key and the file name under the dataset
            // path.
            return "DataSource = " + GlobalDefinitions.GetEvroRixDatasetPath() + "\\" + Globals.DATABASE_NAME_DATASET;
        }
        #endregion methods
    }
}
