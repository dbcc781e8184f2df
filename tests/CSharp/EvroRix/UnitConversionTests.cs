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
        private readonly string m_folder = Path.Combine(Path.GetTempPath(), "cache-" + Guid.NewGuid().ToString("N"));
        private readonly string m_keyPath;
        private readonly SQLiteConnection m_connection;
        private readonly DataUnitConversionEngine m_engine;

        public UnitConversionTests()
        {
            AldaVio.ApplicationInfo info = new AldaVio.ApplicationInfo(Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly());
            m_keyPath = @"Software\TorsaNo\TruePlanning_" + info.MajorVersion + "_" + info.MinorVersion;
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(m_keyPath))
            {
                key.SetValue("AppDataPath", m_folder);
            }
            Assert.Equal("", new TPSupport.TPSupport().ConfigureEnvironment("EvroRix"));
            m_connection = new SQLiteConnection("DataSource = " + Path.Combine(m_folder, info.GetTruePlanningName(), "Cache", "Cache"));
            m_connection.Open();
            // The test's own rates: a pound sterling is 0.8 dollars' worth, UK prices rise 2 % a year.
            using (SQLiteCommand command = new SQLiteCommand("UPDATE GlobalExchangeRates SET ExchangeRate = 0.8 WHERE CountryId = 2; UPDATE GlobalEscalations SET Year2000 = 0.02 WHERE CountryId = 2", m_connection))
            {
                command.ExecuteNonQuery();
            }
            Connections connections = (Connections)FormatterServices.GetUninitializedObject(typeof(Connections));
            typeof(Connections).GetField("m_sqliteConnection", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(connections, m_connection);

            CVFactors cvFactors = new CVFactors(connections) { ProjectId = Guid.Empty };
            Escalations escalations = new Escalations(connections) { ProjectId = Guid.Empty };
            m_engine = new DataUnitConversionEngine(new DataTypes(connections), new DataUnitConversions(connections), new Countries(connections),
                cvFactors, new ExchangeRates(connections), escalations);
        }

        public void Dispose()
        {
            m_connection.Dispose();
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(m_keyPath, true)) key.DeleteValue("AppDataPath", false);
            Directory.Delete(m_folder, true);
        }

        private static UnitConversion Unc(string type, string unit, object value, string country = "", int year = 0)
        {
            UnitConversion unc = new UnitConversion { ValueTypeShortName = type, Unit = unit, Value = value, CountryCode = country, Kind = GlobalDefinitions.Kind.Metric };
            if (year > 0) unc.EconomicBaseYear = new DateTime(year, 1, 1);
            return unc;
        }

        [Fact]
        public void PoundsBecomeKilograms()
        {
            UnitConversion kilograms = Unc("Mass", "kg", null);
            m_engine.ConvertUnits(Unc("Mass", "lb", 10.0), kilograms);

            Assert.Equal(4.5359237, (double)kilograms.Value, 9);
        }

        [Fact]
        public void CurrencyTakesTheExchangeRateThenTheDestinationEscalation()
        {
            UnitConversion pounds = Unc("Currency", "$", null, "UK", 2002);
            m_engine.ConvertUnits(Unc("Currency", "$", 100.0, "US", 2000), pounds);

            Assert.Equal(100 * 0.8 * 1.02 * 1.02, (double)pounds.Value, 9);
        }

        [Fact]
        public void CurrencyWithoutADestinationYearIsRefused()
        {
            Assert.Throws<Exception>(() => m_engine.ConvertUnits(Unc("Currency", "$", 100.0, "US", 2000), Unc("Currency", "$", null, "UK")));
        }
    }
}
