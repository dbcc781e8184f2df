using System;
using System.Data.SQLite;
using System.Globalization;
using System.IO;
using System.Linq;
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
                    AddReferenceData(connection, transaction);
                    transaction.Commit();
                }
            }
        }

        /// <summary>
        /// Fills the exchange rates, conversion factors and escalations from ReferenceData.csv, one
        /// Country,Year,ExchangeRate,PriceIndex a line for every year of each country: the rate is
        /// the currency's units per US dollar, and is the country's conversion factor too; a year's
        /// escalation is the rise of the price index to the next year, so escalating between two
        /// years gives the ratio of their indices. The figures are published yearly averages: the
        /// Federal Reserve's dollars per pound and per euro (G.5A), inverted, and the consumer price
        /// indices of the BLS (CPI-U, 1982-84 = 100), the ONS (CPI, 2015 = 100) and Destatis (VPI,
        /// 2020 = 100).
        /// </summary>
        private static void AddReferenceData(SQLiteConnection connection, SQLiteTransaction transaction)
        {
            string[][] rows;
            using (StreamReader reader = new StreamReader(typeof(TPSupport).Assembly.GetManifestResourceStream("TPSupport.ReferenceData.csv")))
            {
                rows = reader.ReadToEnd().Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(line => line.Split(',')).ToArray();
            }
            foreach (string[] row in rows)
            {
                foreach (string table in new[] { "GlobalExchangeRates", "GlobalCVFactors" })
                {
                    Execute(connection, transaction, "INSERT INTO " + table + " SELECT CountryId, $year, $rate FROM Countries WHERE CountryCode = $country",
                        "$country", row[0], "$year", int.Parse(row[1]), "$rate", double.Parse(row[2], CultureInfo.InvariantCulture));
                }
            }

            int[] years = rows.Select(row => int.Parse(row[1])).Distinct().OrderBy(year => year).ToArray();
            Execute(connection, transaction, "CREATE TABLE GlobalEscalations (EscalationId TEXT, Name TEXT, EnglishName TEXT, CountryId INT, EconomicYear INT, UseAsDefault INT, ReadOnly INT, FiscalStart INT, Source TEXT" +
                string.Concat(years.Take(years.Length - 1).Select(year => ", Year" + year + " REAL")) + ")");
            foreach (IGrouping<string, string[]> country in rows.GroupBy(row => row[0]))
            {
                double[] index = years.Select(year => double.Parse(country.Single(row => int.Parse(row[1]) == year)[3], CultureInfo.InvariantCulture)).ToArray();
                object[] parameters = new object[] { "$id", Guid.NewGuid().ToString(), "$country", country.Key, "$year", years[0] }
                    .Concat(Enumerable.Range(0, years.Length - 1).SelectMany(i => new object[] { "$y" + i, index[i + 1] / index[i] - 1 })).ToArray();
                Execute(connection, transaction, "INSERT INTO GlobalEscalations SELECT $id, 'Default', 'Default', CountryId, $year, 1, 1, 1, ''" +
                    string.Concat(Enumerable.Range(0, years.Length - 1).Select(i => ", $y" + i)) + " FROM Countries WHERE CountryCode = $country", parameters);
            }
        }

        /// <summary>Runs a statement with its parameters, given as name, value, name, value...</summary>
        private static void Execute(SQLiteConnection connection, SQLiteTransaction transaction, string sql, params object[] parameters)
        {
            using (SQLiteCommand command = new SQLiteCommand(sql, connection, transaction))
            {
                for (int i = 0; i < parameters.Length; i += 2)
                {
                    command.Parameters.AddWithValue((string)parameters[i], parameters[i + 1]);
                }
                command.ExecuteNonQuery();
            }
        }

        public void Dispose()
        {
        }

        // INT columns read back as Int32, which the readers' Field<int> needs. AddReferenceData
        // fills the rates, factors and escalations.
        private const string Schema = @"
CREATE TABLE Countries (CountryId INT PRIMARY KEY, CountryCode TEXT, CountryName TEXT, MSCode INT, CurrencyCode TEXT, CurrencyName TEXT, CurrencySymbol TEXT);
INSERT INTO Countries VALUES (1, 'USA', 'United States', 840, 'USD', 'US Dollar', '$');
INSERT INTO Countries VALUES (2, 'GBR', 'United Kingdom', 826, 'GBP', 'Pound Sterling', '£');
INSERT INTO Countries VALUES (3, 'DEU', 'Germany', 276, 'EUR', 'Euro', '€');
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
CREATE TABLE GlobalCVFactors (CountryId INT, EconomicYear INT, CVFactor REAL);
";
    }
}
