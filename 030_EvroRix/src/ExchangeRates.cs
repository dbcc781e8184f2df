using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EvroRix
{
    /// <summary>
    /// Exchange rates per country and economic year, read once from the cache's
    /// GlobalExchangeRates table on first use.
    /// </summary>
    public class ExchangeRates
    {
        private readonly Connections m_connections;
        private Dictionary<int, List<ExchangeRate>> m_exchangeRateDict = null;

        public ExchangeRates(Connections connections)
        {
            m_connections = connections;
        }

        /// <summary>
        /// Returns 1 when the country has no rates. A year without a rate takes the rate of the
        /// nearest year that has one, the earlier year on a tie.
        /// </summary>
        public double GetExchangeRate(int countryId, int year)
        {
            if (m_exchangeRateDict == null)
            {
                m_exchangeRateDict = new Dictionary<int, List<ExchangeRate>>();
                try
                {
                    DataTable table = Recordset.ReadDataTable(m_connections.Connection, "SELECT * FROM GlobalExchangeRates");
                    foreach (DataRow row in table.Rows)
                    {
                        ExchangeRate rate = new ExchangeRate
                        {
                            CountryId = Convert.ToInt32(row["CountryId"]),
                            EconomicYear = Convert.ToInt32(row["EconomicYear"]),
                            ER = Convert.ToDouble(row["ExchangeRate"])
                        };
                        if (!m_exchangeRateDict.ContainsKey(rate.CountryId))
                        {
                            m_exchangeRateDict[rate.CountryId] = new List<ExchangeRate>();
                        }
                        m_exchangeRateDict[rate.CountryId].Add(rate);
                    }
                }
                catch
                {
                    // No table means no rates: every lookup returns 1.
                    m_exchangeRateDict.Clear();
                }
            }

            List<ExchangeRate> rates;
            if (!m_exchangeRateDict.TryGetValue(countryId, out rates) || rates.Count == 0)
            {
                return 1;
            }
            return rates.OrderBy(r => Math.Abs(r.EconomicYear - year)).ThenBy(r => r.EconomicYear).First().ER;
        }
    }
}
