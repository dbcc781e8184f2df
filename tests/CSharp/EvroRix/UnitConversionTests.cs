/*
 * Builds a DataUnitConversionEngine on the cache database that TPSupport.ConfigureEnvironment
 * writes into a temporary app-data folder. The tests then convert mass and currency values and
 * load broken factor rows. The constructor points the version key's AppDataPath at the folder,
 * runs the setup, opens a SQLite connection on the cache file and injects it into an uninitialised
 * Connections, so every lookup object shares that one connection. Dispose closes the connection
 * before removing the registry value and the folder. xUnit builds a new instance for each test, so
 * each test gets its own folder and cache.
 */
using System;
using System.Data.SQLite;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using EvroRix;
using Microsoft.Win32;
using Xunit;

namespace Program.Tests.EvroRix
{
    /// <summary>
    /// The unit conversion engine on the cache that TPSupport makes. Connections finds the cache
    /// through ApplicationSpace, which Mono can't load (WindowsFormsIntegration), so the test
    /// begins behind it: the connection is opened on the cache file the same way.
    /// </summary>
    [Collection("TruePlanning registry key")]
    public class UnitConversionTests : IDisposable
    {
        /// <summary>
        /// A unique folder per instance keeps tests from reading each other's caches.
        /// </summary>
        private readonly string m_folder = Path.Combine(Path.GetTempPath(), "cache-" + Guid.NewGuid().ToString("N"));
        private readonly string m_keyPath;
        private readonly SQLiteConnection m_connection;
        private readonly Connections m_connections;
        private readonly DataUnitConversionEngine m_engine;
        private readonly Countries m_countries;

        public UnitConversionTests()
        {
            AldaVio.ApplicationInfo info = new AldaVio.ApplicationInfo(Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly());
            // The key name is built from the running assembly's major and minor version, the same
            // pattern that GetTruePlanningName returns.
            m_keyPath = @"Software\TorsaNo\TruePlanning_" + info.MajorVersion + "_" + info.MinorVersion;
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(m_keyPath))
            {
                key.SetValue("AppDataPath", m_folder);
            }
            // The test expects an empty string; any other text fails the fixture before the cache
            // is opened.
            Assert.Equal("", new TPSupport.TPSupport().ConfigureEnvironment("EvroRix"));
            m_connection = new SQLiteConnection("DataSource = " + Path.Combine(m_folder, info.GetTruePlanningName(), "Cache", "Cache"));
            m_connection.Open();
            m_connections = (Connections)FormatterServices.GetUninitializedObject(typeof(Connections));
            // GetUninitializedObject runs no constructor, so this private field is the only state
            // the Connections object has.
            typeof(Connections).GetField("m_sqliteConnection", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(m_connections, m_connection);

            // Setting ProjectId is where these objects read their tables, as the two
            // unreadable-row tests show by expecting the throw from this same initializer.
            CVFactors cvFactors = new CVFactors(m_connections) { ProjectId = Guid.Empty };
            Escalations escalations = new Escalations(m_connections) { ProjectId = Guid.Empty };
            m_countries = new Countries(m_connections);
            m_engine = new DataUnitConversionEngine(new DataTypes(m_connections), new DataUnitConversions(m_connections), m_countries,
                cvFactors, new ExchangeRates(m_connections), escalations);
        }

        public void Dispose()
        {
            m_connection.Dispose();
            // DeleteValue with false ignores a missing value, so disposing still succeeds if the
            // value was never written.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(m_keyPath, true)) key.DeleteValue("AppDataPath", false);
            Directory.Delete(m_folder, true);
        }

        private static UnitConversion Unc(string type, string unit, object value, string country = "", int year = 0)
        {
            UnitConversion unc = new UnitConversion { ValueTypeShortName = type, Unit = unit, Value = value, CountryCode = country, Kind = GlobalDefinitions.Kind.Metric };
            // A year of 0 leaves EconomicBaseYear unset, which the refused-currency test relies
            // on.
            if (year > 0) unc.EconomicBaseYear = new DateTime(year, 1, 1);
            return unc;
        }

        [Fact]
        public void PoundsBecomeKilograms()
        {
            UnitConversion kilograms = Unc("Mass", "kg", null);
            m_engine.ConvertUnits(Unc("Mass", "lb", 10.0), kilograms);

            // One pound is defined as exactly 0.45359237 kg, so 10 lb is 4.5359237 kg.
            Assert.Equal(4.5359237, (double)kilograms.Value, 9);
        }

        [Fact]
        public void CurrencyTakesTheExchangeRateThenTheDestinationEscalation()
        {
            UnitConversion pounds = Unc("Currency", "$", null, "GBR", 2010);
            m_engine.ConvertUnits(Unc("Currency", "$", 100.0, "USA", 2000), pounds);

            // ReferenceData.csv: 0.6598 pounds to the dollar in 2000; UK price index 72.6 in 2000, 89.4 in 2010.
            Assert.Equal(100 * 0.6598 * 89.4 / 72.6, (double)pounds.Value, 9);
        }

        [Fact]
        public void TheProgramsDefaultCountryIsOneOfTheCountries()
        {
            // An input, metric or attribute without a country takes the project's default country.
            Assert.Equal("USD", m_countries.GetCountry(new Project().DefaultCountryCode).CurrencyCode);
        }

        [Fact]
        public void UnreadableConversionFactorsAreReportedNotTakenAsOne()
        {
            // The new row's last column is NULL; the test expects reading it to throw
            // InvalidCastException rather than give a factor of 1.
            using (SQLiteCommand command = new SQLiteCommand("INSERT INTO GlobalCVFactors VALUES (1, 2030, NULL)", m_connection))
            {
                command.ExecuteNonQuery();
            }

            Assert.ThrowsAny<InvalidCastException>(() => new CVFactors(m_connections) { ProjectId = Guid.Empty });
        }

        [Fact]
        public void UnreadableEscalationsAreReportedNotTakenAsZero()
        {
            // Copying the first row makes an exact duplicate, and the test expects loading to
            // throw ArgumentException rather than keep either copy.
            using (SQLiteCommand command = new SQLiteCommand("INSERT INTO GlobalEscalations SELECT * FROM GlobalEscalations LIMIT 1", m_connection))
            {
                command.ExecuteNonQuery();
            }

            Assert.Throws<ArgumentException>(() => new Escalations(m_connections) { ProjectId = Guid.Empty });
        }

        [Fact]
        public void CurrencyWithoutADestinationYearIsRefused()
        {
            // Unc leaves the destination's EconomicBaseYear unset because no year is passed, so
            // escalation has no target year; Assert.Throws demands exactly Exception, not a
            // subclass.
            Assert.Throws<Exception>(() => m_engine.ConvertUnits(Unc("Currency", "$", 100.0, "USA", 2000), Unc("Currency", "$", null, "GBR")));
        }
    }
}
