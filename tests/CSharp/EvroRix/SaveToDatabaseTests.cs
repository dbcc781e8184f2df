/*
 * Replays the steps of saving findings into a new SQLite database and registering that database in
 * the dataset catalogue, then checks both through full-text search. The dataset database is
 * connected at a path whose folders don't exist yet, and its table is created. The user database
 * is then created directly under the temp root, given two findings rows, and listed in the DataSet
 * table with its connection string. All calls go through one engine, so the names given to
 * ConnectDatabase and CreateDatabase are the keys that every later call uses.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using ValvoVex.Engine.SQLite;
using ValvoVex.Model;
using Xunit;

namespace Program.Tests.EvroRix
{
    /// <summary>
    /// Save to Database: DatabaseCreationEngine.SaveFindingsToDatabase's calls to ValvoVex, replayed
    /// (the engine finds its dataset folder and column names through ApplicationSpace, which Mono
    /// can't load).
    /// </summary>
    public class SaveToDatabaseTests
    {
        [Fact]
        public void FindingsSavedOnANewMachineAreFoundAgain()
        {
            // A new machine: the application data folder holds no DataSet folder yet.
            string root = Path.Combine(Path.GetTempPath(), "save-" + Guid.NewGuid().ToString("N"));
            // The DataSet folder lies two levels below root and the test never creates it, so
            // connecting here is the new-machine case under test.
            string dataSet = Path.Combine(root, "TruePlanning_16_2", "DataSet", Globals.DATABASE_NAME_DATASET);
            string userDatabase = Path.Combine(root, "Pumps.tfdb");
            SQLiteDBEngine engine = new SQLiteDBEngine();
            try
            {
                engine.ConnectDatabase(Globals.DATABASE_NAME_DATASET, "DataSource = " + dataSet);
                engine.CreateTable(Globals.DATABASE_NAME_DATASET, Globals.CreateDataSetTableStructure(), Globals.CreateDataSetDBTableColDefs(), true);
                // Only root is created, after the dataset connection, because the user database
                // file goes directly inside it.
                Directory.CreateDirectory(root);
                engine.CreateDatabase("Pumps", userDatabase);
                DataTable findings = Globals.CreateFindingTableStructure();
                findings.Rows.Add(Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), "Cost per kilogram", 14L, "Pump cost rises with weight", "");
                findings.Rows.Add(Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), "Power", 9L, "Motors above 5 kW", "");
                engine.CreateTable("Pumps", findings, Globals.CreateFindingsDBTableColDefs(), true);
                // The connection string stored here must match the one asserted below character
                // for character.
                engine.ExecuteNonQuery(Globals.DATABASE_NAME_DATASET, "INSERT INTO DataSet ([DataSetId], [Name], [Description], [Tags], [DatabaseType], [ConnectionString]) " +
                    "VALUES ('" + Guid.NewGuid() + "', 'Pumps', '', '', 'SQLite', 'DataSource = " + userDatabase + "')");

                DataTable found = engine.ExecuteFullTextSearch("Pumps", Globals.VIRTUAL_DATATABLE_NAME_VFINDINGS, "weight");
                // Only the first row's description contains "weight", so exactly one row is
                // expected back.
                Assert.Equal("Cost per kilogram", Assert.Single(found.Rows.Cast<DataRow>())["Name"]);
                DataTable databases = engine.ExecuteFullTextSearch(Globals.DATABASE_NAME_DATASET, Globals.VIRTUAL_DATATABLE_NAME_VDATASET, "Pumps");
                Assert.Equal("DataSource = " + userDatabase, Assert.Single(databases.Rows.Cast<DataRow>())["ConnectionString"]);
            }
            finally
            {
                // Both connections are closed before the folder is deleted, so no open database
                // file is left in the tree being removed.
                engine.DisconnectDatabase("Pumps");
                engine.DisconnectDatabase(Globals.DATABASE_NAME_DATASET);
                if (Directory.Exists(root)) Directory.Delete(root, true);
            }
        }
    }
}
