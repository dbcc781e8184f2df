using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Windows.Forms;

namespace EvroRix {
    /// <summary>
    /// The Countries class holds the countries read from the cache.
    /// </summary>
    public class Countries {

        #region Fields (3) 

        /// <summary>
        /// These are three indexes over the same Country objects. Each key must be unique per
        /// table, because Dictionary.Add throws on duplicates. String keys compare
        /// case-sensitively.
        /// </summary>
        private Dictionary<string, Country> m_countryCodeDict = new Dictionary<string, Country>();
        private Dictionary<int, Country> m_countryIdDict = new Dictionary<int, Country>();
        private Dictionary<string, Country> m_countryNameDict = new Dictionary<string, Country>();

        #endregion Fields 

        #region Constructors (1) 

        /// <summary>
        /// Initializes a new instance of the Countries class.
        /// </summary>
        /// <param name="connections">The connection instance.</param>
        public Countries(Connections connections) {
            SetDefaultValues(connections);
        }

        #endregion Constructors 

        #region Methods (6) 

        /// <summary>
        /// Set the default class variables.
        /// </summary>
        /// <param name="connections">The connection instance.</param>
        private void SetDefaultValues(Connections connections) {
            m_countryCodeDict.Clear();
            m_countryIdDict.Clear();

            // FillDictionaries expects the columns CountryId, CountryCode, MSCode, CurrencyCode,
            // CountryName, CurrencyName and CurrencySymbol in this table.
            string sql = "SELECT * FROM Countries";
            DataTable countryDataTable = Recordset.ReadDataTable(connections.Connection, sql);
            FillDictionaries(countryDataTable);
        }

        /// <summary>
        /// Fill the dictionaries with the values from the default datatable.
        /// </summary>
        /// <param name="countryDataTable">The data table with the default countries.</param>
        private void FillDictionaries(DataTable countryDataTable) {
            // On a null table the lookups stay as they were. On first load that means GetCountries
            // returns an empty list and every lookup returns null.
            if (countryDataTable == null)
                return;

            m_countryCodeDict.Clear();
            m_countryIdDict.Clear();
            m_countryNameDict.Clear();

            foreach (DataRow row in countryDataTable.Rows) {
                Country cntry = new Country();
                // Convert.ToInt16 throws on values outside -32768..32767 and on DBNull.
                // Convert.ToString turns DBNull into an empty string, which then becomes a key.
                cntry.CountryId = Convert.ToInt16(row["CountryId"]);
                cntry.CountryCode = Convert.ToString(row["CountryCode"]);
                cntry.MSCode = Convert.ToInt16(row["MSCode"]);
                cntry.CurrencyCode = Convert.ToString(row["CurrencyCode"]);
                cntry.CountryName = Convert.ToString(row["CountryName"]);
                cntry.CurrencyName = Convert.ToString(row["CurrencyName"]);
                cntry.CurrencySymbol = Convert.ToString(row["CurrencySymbol"]);

                // A duplicate code, id or name throws here and leaves the dictionaries partly
                // filled.
                m_countryCodeDict.Add(cntry.CountryCode, cntry);
                m_countryIdDict.Add(cntry.CountryId, cntry);
                m_countryNameDict.Add(cntry.CountryName, cntry);
            }
        }

        /// <summary>
        /// Gets a list of Country objects.
        /// </summary>
        /// <returns></returns>
        public List<Country> GetCountries() {
            List<Country> countryList = new List<Country>();

            // The list follows the dictionary's enumeration order, which is not guaranteed to
            // match the table's row order.
            foreach (KeyValuePair<int, Country> pair in this.m_countryIdDict) {
                countryList.Add(pair.Value);
            }

            return countryList;
        }

        /// <summary>
        /// Gets the country by country code.
        /// </summary>
        /// <param name="countryCode">The country code to look for.</param>
        /// <returns>A Country instance.
        /// </returns>
        public Country GetCountry(string countryCode) {
            // A null code throws ArgumentNullException; an unknown code returns null.
            if (m_countryCodeDict.ContainsKey(countryCode)) {
                return m_countryCodeDict[countryCode];
            }
            else
                return null;
        }

        /// <summary>
        /// Gets the country by country id.
        /// </summary>
        /// <param name="countryId">The country id to look for.</param>
        /// <returns>A Country instance.
        /// </returns>
        public Country GetCountry(int countryId) {
            // An unknown id returns null rather than throwing.
            if (m_countryIdDict.ContainsKey(countryId)) {
                return m_countryIdDict[countryId];
            }
            else
                return null;
        }

        /// <summary>
        /// Gets the country by its id held as text. Text that is not an integer gives null, as an
        /// unknown id does.
        /// </summary>
        public Country GetCountryById(string countryId) {
            int id;
            return int.TryParse(countryId, out id) ? GetCountry(id) : null;
        }


        /// <summary>
        /// Gets the country by country name.
        /// </summary>
        /// <param name="countryName">The country name to look for.</param>
        /// <returns>A Country instance.
        /// </returns>
        public Country GetCountryByName(string countryName) {
            // A null name throws ArgumentNullException; an unknown name returns null.
            if (m_countryNameDict.ContainsKey(countryName)) {
                return m_countryNameDict[countryName];
            } else {
                return null;
            }
        }

        #endregion Methods 
    }
}
