using System;
using System.Data.SQLite;
using System.IO;
using System.Reflection;
using Microsoft.Win32;

namespace TPSupport
{
    /// <summary>
    /// Prepares the planning environment a client program runs in: its cache database, the
    /// reference tables (value types, units, countries, exchange rates, conversion factors,
    /// escalations) that the client reads, in the folder the client looks in.
    /// </summary>
    public class TPSupport : IDisposable
    {
        /// <summary>
        /// Creates the client's cache database when it is missing. The folder is the AppDataPath
        /// under HKCU\Software\TorsaNo\TruePlanning_Major_Minor (the user's application data
        /// folder when unset), then the planning name, then Cache\Cache. Returns "" on success,
        /// else the error message.
        /// </summary>
        public string ConfigureEnvironment(string clientName)
        {
            try
            {
                AldaVio.ApplicationInfo info = new AldaVio.ApplicationInfo(Assembly.GetEntryAssembly() ?? Assembly.GetCallingAssembly());
                RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\TorsaNo\TruePlanning_" + info.MajorVersion + "_" + info.MinorVersion);
                object value = key != null ? key.GetValue("AppDataPath", "") : null;
                string appDataPath = value != null && value.ToString() != ""
                    ? value.ToString()
                    : Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                string cacheFolder = Path.Combine(appDataPath, info.GetTruePlanningName(), "Cache");
                CreateCache(Path.Combine(cacheFolder, "Cache"));
                return "";
            }
            catch (Exception ex)
            {
                return clientName + ": " + ex.Message;
            }
        }

        /// <summary>Writes a cache database with the reference tables, unless the file exists.</summary>
        private static void CreateCache(string fileName)
        {
            if (File.Exists(fileName))
            {
                return;
            }
            Directory.CreateDirectory(Path.GetDirectoryName(fileName));
            using (SQLiteConnection connection = new SQLiteConnection("DataSource = " + fileName))
            {
                connection.Open();
                using (SQLiteTransaction transaction = connection.BeginTransaction())
                using (SQLiteCommand command = new SQLiteCommand(Schema, connection, transaction))
                {
                    command.ExecuteNonQuery();
                    transaction.Commit();
                }
            }
        }

        public void Dispose()
        {
        }

        // INT columns read back as Int32, which the readers' Field<int> needs. Rates, factors and
        // escalations are neutral (1, 1, 0): the user's own data replace them.
        private const string Schema = @"
CREATE TABLE Countries (CountryId INT PRIMARY KEY, CountryCode TEXT, CountryName TEXT, MSCode INT, CurrencyCode TEXT, CurrencyName TEXT, CurrencySymbol TEXT);
INSERT INTO Countries VALUES (1, 'US', 'United States', 840, 'USD', 'US Dollar', '$');
INSERT INTO Countries VALUES (2, 'UK', 'United Kingdom', 826, 'GBP', 'Pound Sterling', '£');
INSERT INTO Countries VALUES (3, 'DE', 'Germany', 276, 'EUR', 'Euro', '€');
CREATE TABLE DataTypes (ValueType INT PRIMARY KEY, ShortName TEXT, IntrinsicType INT, IsRate BIT, Numerator INT, Denominator INT, IsCurrency BIT, IsSelectable BIT, NeedsConversion BIT, VisibleInAnalyst BIT, VisibleInPlannerOptions BIT, VisibleAttribute BIT, IsCustomizable BIT);
INSERT INTO DataTypes VALUES (1, 'Text', 8, 0, 1, NULL, 0, 1, 0, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (2, 'Number', 5, 0, 2, NULL, 0, 1, 0, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (3, 'Integer', 3, 0, 3, NULL, 0, 1, 0, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (4, 'Date', 7, 0, 4, NULL, 0, 1, 0, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (5, 'Currency', 5, 0, 5, NULL, 1, 1, 1, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (6, 'Mass', 5, 0, 6, NULL, 0, 1, 1, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (7, 'Length', 5, 0, 7, NULL, 0, 1, 1, 1, 1, 1, 0);
INSERT INTO DataTypes VALUES (8, 'CurrencyPerMass', 5, 1, 5, 6, 1, 1, 1, 1, 1, 1, 0);
CREATE TABLE DataUnitConversions (Type INT, OrderNum INT, DataUnit TEXT, CVFactor REAL, ConvertFromShown TEXT, IsDefault BIT, Measurement TEXT);
INSERT INTO DataUnitConversions VALUES (5, 1, '$', 1, '', 1, 'Currency');
INSERT INTO DataUnitConversions VALUES (6, 1, 'kg', 1, '', 1, 'Mass');
INSERT INTO DataUnitConversions VALUES (6, 2, 'lb', 0.45359237, '', 0, 'Mass');
INSERT INTO DataUnitConversions VALUES (6, 3, 't', 1000, '', 0, 'Mass');
INSERT INTO DataUnitConversions VALUES (7, 1, 'm', 1, '', 1, 'Length');
INSERT INTO DataUnitConversions VALUES (7, 2, 'ft', 0.3048, '', 0, 'Length');
INSERT INTO DataUnitConversions VALUES (7, 3, 'km', 1000, '', 0, 'Length');
CREATE TABLE GlobalExchangeRates (CountryId INT, EconomicYear INT, ExchangeRate REAL);
INSERT INTO GlobalExchangeRates VALUES (1, 2000, 1), (2, 2000, 1), (3, 2000, 1);
CREATE TABLE GlobalCVFactors (CountryId INT, EconomicYear INT, CVFactor REAL);
INSERT INTO GlobalCVFactors VALUES (1, 2000, 1), (2, 2000, 1), (3, 2000, 1);
CREATE TABLE GlobalEscalations (EscalationId TEXT, Name TEXT, EnglishName TEXT, CountryId INT, EconomicYear INT, UseAsDefault INT, ReadOnly INT, FiscalStart INT, Source TEXT, Year2000 REAL);
INSERT INTO GlobalEscalations VALUES ('7d3f1b8e-0c52-4c1e-9a55-2f4e8b6a1c01', 'Default', 'Default', 1, 2000, 1, 1, 1, '', 0);
INSERT INTO GlobalEscalations VALUES ('7d3f1b8e-0c52-4c1e-9a55-2f4e8b6a1c02', 'Default', 'Default', 2, 2000, 1, 1, 1, '', 0);
INSERT INTO GlobalEscalations VALUES ('7d3f1b8e-0c52-4c1e-9a55-2f4e8b6a1c03', 'Default', 'Default', 3, 2000, 1, 1, 1, '', 0);
";
    }
}
