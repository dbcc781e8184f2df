/*
 * Holds one named escalation series for a country and economic year, with one rate per year in a
 * year-sorted dictionary. GetValue returns a year's rate and falls back to GetClosestValue when
 * that year has no entry. GetFlateValue compounds those rates over a span of years into a single
 * multiplying factor.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EvroRix
{
    public class Escalation
    {
        private Guid m_id = Guid.Empty;
        public Guid Id { get { return m_id; } set { m_id = value; } }

        private string m_name = "";
        public string Name { get { return m_name; } set { m_name = value; } }

        private int m_countryId;
        public int CountryId { get { return m_countryId; } set { m_countryId = value; } }

        private int m_economicYear;
        public int EconomicYear { get { return m_economicYear; } set { m_economicYear = value; } }

        private int m_useAsDefault;
        public int UseAsDefault { get { return m_useAsDefault; } set { m_useAsDefault = value; } }

        private int m_readOnly;
        public int ReadOnly { get { return m_readOnly; } set { m_readOnly = value; } }

        private int m_fiscalStart;
        public int FiscalStart { get { return m_fiscalStart; } set { m_fiscalStart = value; } }

        private string m_source = "";
        public string Source { get { return m_source; } set { m_source = value; } }


        /// <summary>
        /// Year to Escalation value Dictionary
        /// </summary>
        private SortedDictionary<int, double> m_valueDict = new SortedDictionary<int, double>();
        /// <summary>
        /// The setter replaces the whole dictionary. Its keys stay in ascending year order because
        /// of the SortedDictionary type, and GetClosestValue relies on that for First, Last and its
        /// forward scan.
        /// </summary>
        public SortedDictionary<int, double> ValueDict { get { return m_valueDict; } set { m_valueDict = value; } }

        public double GetValue(int year)
        {
            if (m_valueDict.ContainsKey(year))
                return m_valueDict[year];
            else
                return GetClosestValue(year);
        }

        /// <summary>
        /// Needs at least one year, since First and Last throw on an empty dictionary. A year
        /// before the first key or after the last key gets that end's rate. Otherwise the scan
        /// keeps the last key below the year and stops at the first key above it. Example with keys
        /// 2010 and 2014: year 2011 is 1 away from 2010 and 3 away from 2014, so it returns the
        /// 2010 rate.
        /// </summary>
        public double GetClosestValue(int year)
        {
            if (m_valueDict.ContainsKey(year))
                return m_valueDict[year];
            else if (year < m_valueDict.First().Key)
                return m_valueDict.First().Value;
            else if (year > m_valueDict.Last().Key)
                return m_valueDict.Last().Value;

            KeyValuePair<int, double> kvpp = new KeyValuePair<int, double>();
            KeyValuePair<int, double> kvpn = new KeyValuePair<int, double>();

            foreach (KeyValuePair<int, double> kvp in m_valueDict)
            {
                if (kvp.Key < year)
                {
                    kvpp = kvp;
                }
                else
                {
                    kvpn = kvp;
                    break;
                }
            }

            int yearLow = kvpp.Key;
            int yearHigh = kvpn.Key;

            // Ties go to the later year because the test is strictly less. With keys 2010 and
            // 2014, year 2012 is 2 away from each and returns the 2014 rate.
            if ((year - yearLow) < (yearHigh - year))
                return kvpp.Value;
            else
                return kvpn.Value;
        }

        /// <summary>
        /// Forward, it multiplies (1 + rate) for each year from srcYear up to dstnYear - 1. With
        /// rates 0.02 for 2020 and 0.03 for 2021, GetFlateValue(2020, 2022) = 1.02 * 1.03 = 1.0506.
        /// Equal years give 1.
        /// </summary>
        public double GetFlateValue(int srcYear, int dstnYear)
        {
            double value = 1;

            if (srcYear == dstnYear)
            {
                return value;
            }
            else if (srcYear < dstnYear)
            {
                for (int yr = srcYear; yr < dstnYear; yr++)
                    value *= (1 + GetValue(yr));
            }
            else
            {
                // Going backward divides by the same years' factors, dstnYear to srcYear - 1. So
                // GetFlateValue(2022, 2020) = 1 / 1.0506, the reciprocal of the forward result.
                for (int yr = dstnYear; yr < srcYear; yr++)
                    value /= (1 + GetValue(yr));
            }
            return value;
        }
    }
}
