/*
 * Caches CV factors read from the database, grouped by country and sorted by economic year, and
 * answers per-year lookups from that cache. Setting ProjectId runs Initialize, which reads the
 * project's rows, or the global table when the id is empty, and hands them to FillDictionary.
 * Until ProjectId is set nothing is loaded, and every lookup returns 1. GetCVFactor returns 1 for
 * a country with no rows. A year outside the stored range gets the first or last factor, and any
 * other year gets the factor of its exact or nearest stored year.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EvroRix
{
    public class CVFactor
    {
        private int m_countryId;
        public int CountryId
        {
            get { return m_countryId; }
            set { m_countryId = value; }
        }

        private int m_economicYear;
        public int EconomicYear
        {
            get { return m_economicYear; }
            set { m_economicYear = value; }
        }

        private double m_cvFactor;
        public double CV
        {
            get { return m_cvFactor; }
            set { m_cvFactor = value; }
        }
    }

    public class CVFactors
    {
        private Dictionary<int, List<CVFactor>> m_cvFactorDict = new Dictionary<int, List<CVFactor>>();
        private Guid m_projectId = Guid.Empty;
        private Connections m_connections;

        public Guid ProjectId
        {
            get { return m_projectId; }
            // Setting the id loads factors only if none are loaded yet. Changing the project
            // drops the factors already loaded so that the new project's factors are read.
            set { if (value != m_projectId) m_cvFactorDict.Clear(); m_projectId = value; Initialize(); }
        }

        public CVFactors(Connections connections)
        {
            m_connections = connections;
        }

        private void Initialize()
        {
            // A filled cache makes this a no-op, so setting the same id again does not query the
            // database a second time.
            if (m_cvFactorDict.Count > 0) return;

            try
            {
                string sql = "";
                // An empty id reads the global factors and any other id reads only that project's
                // rows.
                if (m_projectId != Guid.Empty)
                {
                    sql = "SELECT * FROM CVFactors WHERE ProjectId = '" + m_projectId.ToString() + "'";
                }else
                {
                    sql = "SELECT * FROM GlobalCVFactors";
                }
                DataTable cvFactorsTable = Recordset.ReadDataTable(m_connections.Connection, sql);
                FillDictionary(cvFactorsTable);
            }
            catch
            {
                // On any failure the cache is emptied and the id reset, and the error goes on to
                // the caller, so no lookup takes 1 for a factor that could not be read.
                m_cvFactorDict.Clear();
                m_projectId = Guid.Empty;
                throw;
            }
        }

        private void FillDictionary(DataTable cvFactorsTable)
        {
            if (cvFactorsTable == null) return;

            // Each group holds one country's rows in ascending EconomicYear order. GetCVFactor
            // relies on that order for its First/Last checks and its forward scan.
            var results = from myRow in cvFactorsTable.AsEnumerable()
                          group myRow by myRow.Field<Int32>("CountryId") into grouped
                          select grouped.OrderBy(t => t.Field<Int32>("EconomicYear")).CopyToDataTable();

            foreach (DataTable dt in results)
            {
                List<CVFactor> cvs = new List<CVFactor>();
                foreach (DataRow row in dt.Rows)
                {
                    CVFactor cv = new CVFactor();
                    // Convert.ToInt16 throws OverflowException for values outside the short range,
                    // and Initialize's catch then empties the cache.
                    cv.CountryId = Convert.ToInt16(row["CountryId"]);
                    cv.EconomicYear = Convert.ToInt16(row["EconomicYear"]);
                    cv.CV = Convert.ToDouble(row["CVFactor"]);
                    cvs.Add(cv);
                }
                // Grouping makes each list non-empty, so cvs[0] exists, and gives one list per
                // country, so the key is not repeated.
                m_cvFactorDict.Add(cvs[0].CountryId, cvs);
            }
         }

        private List<CVFactor> GetCVFactors(int countryId)
        {
            // An unknown country gets an empty list, which GetCVFactor turns into a factor of 1.
            if (!m_cvFactorDict.ContainsKey(countryId)) return new List<CVFactor>();
            return m_cvFactorDict[countryId];
        }

        public double GetCVFactor(int countryId, int year)
        {
            List<CVFactor> cvs = GetCVFactors(countryId);
            if (cvs.Count == 0) return 1;

            // With factors for 2010 to 2014, year 2005 gets the 2010 factor and year 2020 gets the
            // 2014 factor.
            if (year < cvs.First().EconomicYear) return cvs.First().CV;
            if (year > cvs.Last().EconomicYear) return cvs.Last().CV;

            CVFactor bellow = new CVFactor();
            CVFactor above = new CVFactor();

            // The scan keeps the last year below the target and stops at the first year above it.
            // The clamps above guarantee both are found.
            foreach (CVFactor cv in cvs)
            {
                if (cv.EconomicYear == year) return cv.CV;

                if (cv.EconomicYear < year)
                {
                    bellow.CV = cv.CV;
                    bellow.EconomicYear = cv.EconomicYear;
                }
                else
                {
                    above.CV = cv.CV;
                    above.EconomicYear = cv.EconomicYear;
                    break;
                }
            }

            // A tie goes to the earlier year. With factors for 2010 and 2014, year 2012 gives 2 <=
            // 2 and returns 2010's factor, while 2013 gives 3 <= 1, which is false, and returns
            // 2014's.
            if (year - bellow.EconomicYear <= above.EconomicYear - year) return bellow.CV;

            return above.CV;
        }
    }
}
