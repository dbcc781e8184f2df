using System;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.Win32;
using ValvoVex.Engine.SQLite;
using Xunit;

namespace Program.Tests.EvroRix
{
    [Collection("TruePlanning registry key")]
    public class TPSupportTests
    {
        [Fact]
        public void ConfigureEnvironmentMakesTheCacheTheClientReads()
        {
            AldaVio.ApplicationInfo info = new AldaVio.ApplicationInfo(Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly());
            string keyPath = @"Software\TorsaNo\TruePlanning_" + info.MajorVersion + "_" + info.MinorVersion;
            string folder = Path.Combine(Path.GetTempPath(), "tpsupport-" + Guid.NewGuid().ToString("N"));
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(keyPath))
            {
                key.SetValue("AppDataPath", folder);
            }
            try
            {
                string error = new TPSupport.TPSupport().ConfigureEnvironment("EvroRix");

                string cache = Path.Combine(folder, info.GetTruePlanningName(), "Cache", "Cache");
                Assert.Equal("", error);
                using (SQLiteConnection connection = new SQLiteConnection("DataSource = " + cache))
                {
                    connection.Open();
                    SQLiteRecordset recordset = new SQLiteRecordset();
                    DataTable units = recordset.ReadDataTable(connection, "SELECT * FROM DataUnitConversions");
                    // The client groups units with Field<int>, which needs INT (Int32) columns.
                    Assert.Contains(units.Rows.Cast<DataRow>(), r => r["Type"] is int && (int)r["Type"] == 6 && (string)r["DataUnit"] == "lb");
                    DataTable types = recordset.ReadDataTable(connection, "SELECT * FROM DataTypes");
                    Assert.Equal(new[] { "Text", "Number", "Date" }, new[] { "Text", "Number", "Date" }.Where(n => types.Rows.Cast<DataRow>().Any(r => (string)r["ShortName"] == n)));
                    Assert.Equal(3, recordset.ReadDataTable(connection, "SELECT * FROM GlobalEscalations").Rows.Count);
                }
            }
            finally
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyPath, true)) key.DeleteValue("AppDataPath", false);
                if (Directory.Exists(folder)) Directory.Delete(folder, true);
            }
        }
    }
}
