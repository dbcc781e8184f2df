/*
 * Reads escalation rows from the database into Escalation objects keyed by country and name. The
 * query uses the project's own table when a project is set, and the global table otherwise.
 * Nothing loads in the constructor: assigning ProjectId triggers Initialize, so lookups made
 * before that assignment find no entries and return null or 0. A lookup for a country returns the
 * entry marked UseAsDefault == 1.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EvroRix
{
    public class Escalations
    {
        #region Attributes
        /// <summary>
        /// Initialize reads its database connection from here.
        /// </summary>
        private Connections m_connections = null;


        /// <summary>
        /// Keyed by (CountryId, Name). Tuple keys sort by country and then by name, so
        /// GetEscalation scans in that order.
        /// </summary>
        private SortedDictionary<Tuple<int, string>, Escalation> m_escaltionDict = new SortedDictionary<Tuple<int, string>, Escalation>();

        /// <summary>
        /// 2 possible values:
        /// Guid.Empty if E&amp;P project escalation is not available
        /// Project Guid otherwise
        /// </summary>
        private Guid m_projectId = Guid.Empty;
        /// <summary>
        /// Assigning a value triggers a load. Assigning another project drops the loaded rates,
        /// so that the new project's rates are read.
        /// </summary>
        public Guid ProjectId { get { return m_projectId; } set { if (value != m_projectId) m_escaltionDict.Clear(); m_projectId = value; Initialize(); } }

        #endregion

        #region constructor
        /// <summary>
        /// Only stores the connections. The first read happens when ProjectId is assigned.
        /// </summary>
        public Escalations(Connections connections)
        {
            m_connections = connections;
        }
        #endregion

        #region Methods: Load escalations details
        /// <summary>
        /// Returns early when entries are already loaded, so assigning the same ProjectId again
        /// does not reread the database. An empty result table leaves the dictionary empty, so the
        /// next assignment queries again.
        /// </summary>
        private void Initialize()
        {
            try
            {
                if (m_escaltionDict.Count > 0) return;

                string query = "";

                // Guid.Empty means the project doesn't have its own parameter, so we use client defaults
                if (m_projectId != Guid.Empty) 
                {
                    query = "SELECT * FROM Escalations WHERE ProjectId = '" + m_projectId.ToString() + "'";
                }
                else
                {
                    query = "SELECT * FROM GlobalEscalations";                    
                }

                // FillDictionary returns without adding anything when this result is null.
                DataTable escalationsTable = Recordset.ReadDataTable(m_connections.Connection, query);

                FillDictionary(escalationsTable);
            }
            catch
            {
                // Any failure leaves the dictionary empty with ProjectId set back to Empty, and
                // the error goes on to the caller, so no lookup takes 0 for a rate that could not
                // be read. The next ProjectId assignment tries the load again.
                m_escaltionDict.Clear();
                m_projectId = Guid.Empty;
                throw;
            }
        }

        /// <summary>
        /// Fills the dictionary.
        /// </summary>
        /// <param name="escalationsTable">The escalations table.</param>
        private void FillDictionary(DataTable escalationsTable)
        {
            if (escalationsTable == null)
            {
                return;
            }

            // Each row becomes one Escalation, added once all of its columns have been read.
            foreach (DataRow escalationRow in escalationsTable.Rows)
            {
                Escalation escalation = new Escalation();

                // Columns are matched by name. Known names set properties, EnglishName and
                // ProjectId are skipped, and every other column is taken to hold one year's rate.
                foreach (DataColumn col in escalationsTable.Columns)
                {
                    string colName = col.ColumnName;

                    if (colName == "EscalationId")
                    {
                        escalation.Id = new Guid(Convert.ToString(escalationRow[colName]));
                    }
                    else if (colName == "Name")
                    {
                        escalation.Name = Convert.ToString(escalationRow[colName]);
                    }
                    else if (colName == "EnglishName" || colName == "ProjectId")
                    {
                        continue;
                    }
                    else if (colName == "CountryId")
                    {
                        // Convert.ToInt16 throws for values outside the short range, and the
                        // exception reaches the catch in Initialize.
                        escalation.CountryId = Convert.ToInt16(escalationRow[colName]);
                    }
                    else if (colName == "EconomicYear")
                    {
                        escalation.EconomicYear = Convert.ToInt16(escalationRow[colName]);
                    }
                    else if (colName == "UseAsDefault")
                    {
                        escalation.UseAsDefault = Convert.ToInt16(escalationRow[colName]);
                    }
                    else if (colName == "ReadOnly")
                    {
                        escalation.ReadOnly = Convert.ToInt16(escalationRow[colName]);
                    }
                    else if (colName == "FiscalStart")
                    {
                        escalation.FiscalStart = Convert.ToInt16(escalationRow[colName]);
                    }
                    else if (colName == "Source")
                    {
                        escalation.Source = Convert.ToString(escalationRow[colName]);
                    }
                    else
                    {
                        // must be columns for each year
                        double value = Convert.ToDouble(escalationRow[colName]);
                        // Removing "Year" turns a column name such as "Year2015" into 2015. A name
                        // that does not then parse as a number throws FormatException.
                        int year = Convert.ToInt32(colName.Replace("Year", ""));

                        escalation.ValueDict.Add(year, value);
                    }
                }

                // Add throws when two rows share the same CountryId and Name. Initialize then
                // clears everything that was loaded and rethrows.
                m_escaltionDict.Add(Tuple.Create<int, string>(escalation.CountryId, escalation.Name), escalation);
            }
        }
        #endregion


        #region methods: get data from dictionary
        /// <summary>
        /// Entries for the country that are not marked UseAsDefault == 1 are skipped. If several
        /// are marked, the first in key order (lowest name) wins. Returns null when none is marked.
        /// </summary>
        public Escalation GetEscalation(int countryId)
        {
            foreach (KeyValuePair<Tuple<int, string>, Escalation> kvp in m_escaltionDict)
            {
                if (kvp.Key.Item1 == countryId)
                {
                    if (kvp.Value.UseAsDefault == 1)
                    {
                        return kvp.Value;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Returns 0 when the country has no default entry or nothing is loaded, which looks the
        /// same as a stored rate of 0. Years without a stored rate get the closest year's rate
        /// through GetValue.
        /// </summary>
        public double GetEscalationValue(int countryId, int year)
        {
            Escalation esc = GetEscalation(countryId);

            if (esc != null && esc.UseAsDefault == 1)
            {
                return esc.GetValue(year);
            }

            return 0;
        }
        #endregion
    }
}
