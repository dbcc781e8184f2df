/*
 * Loads unit-conversion rows from the DataUnitConversions table once, at construction, and caches
 * them per value type, ordered by OrderNum. The lookup methods read only that cache.
 * ValidateUnitConversion, GetDefaultUnit and GetSupportedUnitList also look up data types,
 * countries and currency parsing in ApplicationSpace.Workspace. For rate types, units are built as
 * "numerator/denominator" from the two component value types. If loading fails, the cache stays
 * empty, and every lookup returns an empty list, an empty string, null or ObjectIsNull.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EvroRix
{
    public class DataUnitConversions
    {
        /// <summary>
        /// Maps a value type to its conversion rows, sorted by OrderNum; each list is non-empty,
        /// because it is built from a group of at least one row.
        /// </summary>
        Dictionary<int, List<DataUnitConversion>> m_dataUnitConversionsDict = new Dictionary<int, List<DataUnitConversion>>();

        /// <summary>
        /// The connection is used only while loading; nothing here reloads the cache later.
        /// </summary>
        public DataUnitConversions(Connections connections)
        {
            SetDefaultValues(connections);
        }

        private void SetDefaultValues(Connections connections)
        {
            m_dataUnitConversionsDict.Clear();

            // Any exception in the query or in FillDictionary lands in the catch, so the table is
            // never half-loaded.
            try
            {
                string sqlString = "SELECT * FROM DataUnitConversions";
                DataTable dataUnitConversionsTable = EvroRix.Recordset.ReadDataTable(connections.Connection, sqlString);
                FillDictionary(dataUnitConversionsTable);
            }
            catch
            {
                // Drops rows that a failed FillDictionary already added, leaving the cache
                // consistently empty.
                m_dataUnitConversionsDict.Clear();
            }
        }

        private void FillDictionary(DataTable dataUnitConversionsTable)
        {

            // A null table leaves the cache empty rather than throwing.
            if (dataUnitConversionsTable == null)
            {
                return;
            }

            // Splits the rows by Type and sorts each group by OrderNum, so every later scan
            // (default unit, lookup by unit, supported units) sees rows in that order.
            var stuff = from row in dataUnitConversionsTable.AsEnumerable()
                        group row by row.Field<int>("Type") into grp
                        select grp.OrderBy(t => t.Field<int>("OrderNum")).CopyToDataTable();
            foreach (DataTable conversionInfo in stuff)
            {
                List<DataUnitConversion> conversionList = new List<DataUnitConversion>();

                foreach (DataRow dr in conversionInfo.Rows)
                {
                    DataUnitConversion dataUnitConversion = new DataUnitConversion();
                    // These conversions throw on DBNull or out-of-range values, and that aborts
                    // the whole load through the caller's catch.
                    dataUnitConversion.Type = Convert.ToInt16(dr["Type"]);
                    dataUnitConversion.OrderNum = Convert.ToInt16(dr["OrderNum"]);
                    dataUnitConversion.IsDefault = Convert.ToBoolean(dr["IsDefault"]);
                    dataUnitConversion.DataUnit = Convert.ToString(dr["DataUnit"]);
                    dataUnitConversion.CVFactor = Convert.ToDouble(dr["CVFactor"]);
                    dataUnitConversion.ConvertFromShown = Convert.ToString(dr["ConvertFromShown"]);
                    dataUnitConversion.Measurement = Convert.ToString(dr["Measurement"]);
                    conversionList.Add(dataUnitConversion);
                }

                // The key comes from the row's own Type, and the grouping makes it unique, so Add
                // does not meet a duplicate.
                m_dataUnitConversionsDict.Add(conversionList[0].Type, conversionList);
            }

        }

        /// <summary>
        /// Returns the cached list itself, not a copy, so changes a caller makes to it persist.
        /// Unknown types get a new empty list.
        /// </summary>
        public List<DataUnitConversion> GetDataUnitConversions(int valueType)
        {
            if (!m_dataUnitConversionsDict.ContainsKey(valueType))
            {
                return new List<DataUnitConversion>();
            }
            else
            {
                return m_dataUnitConversionsDict[valueType];
            }
        }

        /// <summary>
        /// Compares unit names ignoring case and returns the first match in OrderNum order; returns
        /// null when the type or the unit is unknown.
        /// </summary>
        public DataUnitConversion GetDataUnitConversion(string unitString, int valueType)
        {
            List<DataUnitConversion> dataUnitConversions = GetDataUnitConversions(valueType);
            foreach (DataUnitConversion dataUnitconversion in dataUnitConversions)
            {
                if (String.Compare(dataUnitconversion.DataUnit, unitString, true) == 0)
                {
                    return dataUnitconversion;
                }
            }
            return null;
        }

        /// <summary>
        /// The checks run in a fixed order, and the first failure is returned; Undefined is the
        /// result when every check passes. SupportedUnitList on unc is filled as a side effect
        /// whenever the data type needs conversion and, for currency, the country and year are
        /// valid.
        /// </summary>
        public GlobalDefinitions.DataTypeValidationErrorCode ValidateUnitConversion(string propertyName, UnitConversion unc)
        {
            // An empty cache, meaning a failed or empty load, is reported the same way as a null
            // argument.
            if (m_dataUnitConversionsDict.Count == 0 || unc == null)
            {
                return GlobalDefinitions.DataTypeValidationErrorCode.ObjectIsNull;
            }

            int valueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[unc.ValueTypeShortName];
            if (unc.Kind == GlobalDefinitions.Kind.Undefined)
            {
                return GlobalDefinitions.DataTypeValidationErrorCode.InvalidKind;
            }

            // Data types that need no conversion pass without any unit check.
            if (ApplicationSpace.Workspace.DataTypes.GetDataType(unc.ValueTypeShortName).NeedsConversion)
            {
                if (String.IsNullOrEmpty(unc.Unit))
                {
                    return GlobalDefinitions.DataTypeValidationErrorCode.MissingUnit;
                }

                string unitString = unc.Unit;

                bool currency = ApplicationSpace.Workspace.DataTypes.IsCurrency(unc.ValueTypeShortName);
                if (currency)
                {
                    string volumeMeasurement = "";
                    string countryName = "";
                    DateTime dt = DateTime.MinValue;
                    string cSymbol = "";
                    // Splits the currency unit string into a symbol, a volume measurement, a
                    // country name and a date; only the symbol, the country and the date's year
                    // are used below.
                    ApplicationSpace.Workspace.ParseCurrencyUnits(unitString, ref cSymbol, ref volumeMeasurement, ref countryName, ref dt);

                    Country country = ApplicationSpace.Workspace.Countries.GetCountry(countryName);
                    if (country == null)
                    {
                        return GlobalDefinitions.DataTypeValidationErrorCode.InvalidCountry;
                    }

                    // The year comes from the parsed date; a year outside
                    // ValidEBY.Min..ValidEBY.Max is rejected before the supported units are
                    // computed.
                    if ((dt.Year < GlobalDefinitions.ValidEBY.Min) || (dt.Year > GlobalDefinitions.ValidEBY.Max))
                    {
                        return GlobalDefinitions.DataTypeValidationErrorCode.InvalidEBY;
                    }
                    else
                    {
                        unc.SupportedUnitList = GetSupportedUnitList(valueType, country);
                        // In the currency branch, the NeedConversion check comes before the
                        // membership check. A unit that needs conversion therefore returns
                        // UnitNeedConversion even if its symbol is not supported.
                        if (ApplicationSpace.Workspace.NeedConversion(propertyName, unc.ValueTypeShortName, unc.Unit))
                        {
                            return GlobalDefinitions.DataTypeValidationErrorCode.UnitNeedConversion;
                        }
                        else
                        {
                            // Only the parsed symbol is tested against the list, not the full unit
                            // string.
                            if (GlobalDefinitions.ListContainsInCaseSensitive(unc.SupportedUnitList, cSymbol))
                            {
                                return GlobalDefinitions.DataTypeValidationErrorCode.Undefined;
                            }
                            else
                            {
                                return GlobalDefinitions.DataTypeValidationErrorCode.UnitNotSupport;
                            }
                        }
                    }
                }
                else  //not currency
                {
                    // No country is passed here. GetSupportedUnitList reads a country only for the
                    // currency parts of a rate type.
                    unc.SupportedUnitList = GetSupportedUnitList(valueType, null);


                    // Here the order is reversed from the currency branch: an unsupported unit
                    // returns UnitNotSupport before NeedConversion is asked.
                    if (GlobalDefinitions.ListContainsInCaseSensitive(unc.SupportedUnitList, unitString))
                    {
                        if (ApplicationSpace.Workspace.NeedConversion(propertyName, unc.ValueTypeShortName, unc.Unit))
                        {
                            return GlobalDefinitions.DataTypeValidationErrorCode.UnitNeedConversion;
                        }
                        else
                        {
                            return GlobalDefinitions.DataTypeValidationErrorCode.Undefined;
                        }
                    }
                    else
                    {
                        return GlobalDefinitions.DataTypeValidationErrorCode.UnitNotSupport;
                    }
                }
            }
            else
            {
                return GlobalDefinitions.DataTypeValidationErrorCode.Undefined;
            }
        }

        #region ----default unit-----
        /// <summary>
        /// Get default unit. If it is rate like 'A/B' then get 'default A + '/' + default B'. Else return default unit.
        /// </summary>
        public string GetDefaultUnit(int valueType)
        {
            string defaultUnit = "";
            // With an empty cache, the rate branch would also give empty parts, so this returns
            // early.
            if (m_dataUnitConversionsDict.Count == 0)
            {
                return defaultUnit;
            }

            DataType dataType = ApplicationSpace.Workspace.DataTypes.DataTypeDict[valueType];
            if (dataType.IsRate == true)
            {
                // Numerator and Denominator are value-type ids. If the numerator default is "m"
                // and the denominator default is "s", the result is "m/s". A part with no default
                // contributes "", giving for example "/s".
                int valueType1 = Convert.ToInt32(dataType.Numerator);
                int valueType2 = Convert.ToInt32(dataType.Denominator);
                string defaultUnit1 = GetValueTypeDefaultUnit(valueType1);
                string defaultUnit2 = GetValueTypeDefaultUnit(valueType2);
                defaultUnit = defaultUnit1 + "/" + defaultUnit2;
            }
            else
            {
                defaultUnit = GetValueTypeDefaultUnit(valueType);
            }

            return defaultUnit;
        }

        /// <summary>
        /// Returns the DataUnit of the first row flagged IsDefault, in OrderNum order. It returns
        /// "" when the type is not cached or no row is flagged.
        /// </summary>
        public string GetValueTypeDefaultUnit(int valueType)
        {

            if (!m_dataUnitConversionsDict.ContainsKey(valueType))
            {
                return "";
            }
            else
            {
                foreach (DataUnitConversion dataUnitConversion in m_dataUnitConversionsDict[valueType])
                {
                    if (dataUnitConversion.IsDefault == true)
                    {
                        return dataUnitConversion.DataUnit;
                    }
                }
            }
            return "";

        }
        #endregion

        #region ---- supported unit list-----
        /// <summary>
        /// Throws if valueType is missing from DataTypeDict. For a rate, this builds every
        /// numerator/denominator pair, numerator-major: units [a, b] over [x, y, z] give a/x, a/y,
        /// a/z, b/x, b/y, b/z. An empty side gives an empty list.
        /// </summary>
        public List<string> GetSupportedUnitList(int valueType, Country country)
        {
            List<string> supportedUnitList = new List<string>();
            DataType dataType = ApplicationSpace.Workspace.DataTypes.DataTypeDict[valueType];
            if (dataType.IsRate == true)
            {
                int valueType1 = Convert.ToInt32(dataType.Numerator);
                int valueType2 = Convert.ToInt32(dataType.Denominator);
                // Passing true limits a currency component to the given country's symbol, so the
                // caller must supply a country when a rate contains a currency.
                List<string> supportedUnitList1 = GetValueTypeSupportedUnitList(valueType1, country, true);
                List<string> supportedUnitList2 = GetValueTypeSupportedUnitList(valueType2, country, true);
                foreach (string supportedUnit1 in supportedUnitList1)
                {
                    foreach (string supportedUnit2 in supportedUnitList2)
                    {
                        supportedUnitList.Add(supportedUnit1 + "/" + supportedUnit2);
                    }
                }
            }
            else
            {
                supportedUnitList = GetValueTypeSupportedUnitList(valueType, country, false);
            }

            return supportedUnitList;
        }

        /// <summary>
        /// Get supported unit list for a value type.
        /// </summary>
        public List<string> GetValueTypeSupportedUnitList(int valueType, Country country, bool isRate)
        {
            List<string> supportedUnitList = new List<string>();
            // A currency type must still have cached conversion rows, or it gets no units, even
            // though its symbols come from the countries.
            if (!m_dataUnitConversionsDict.ContainsKey(valueType))
            {
                return supportedUnitList;
            }
            else
            {
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueType))
                {
                    if (isRate)
                    {
                        // Reads country without a null check.
                        supportedUnitList.Add(country.CurrencySymbol);
                    }
                    else
                    {
                        // Collects each distinct currency symbol over all countries, in
                        // GetCountries order; the Contains check makes this quadratic in the
                        // number of countries.
                        foreach (Country c in ApplicationSpace.Workspace.Countries.GetCountries())
                        {
                            if (!supportedUnitList.Contains(c.CurrencySymbol))
                                supportedUnitList.Add(c.CurrencySymbol);
                        }
                    }
                }
                else
                {
                    // Lists DataUnit in OrderNum order; duplicate unit names in the table are
                    // kept.
                    foreach (DataUnitConversion dataUnitConversion in m_dataUnitConversionsDict[valueType])
                    {
                        supportedUnitList.Add(dataUnitConversion.DataUnit);
                    }
                }
            }

            return supportedUnitList;
        }

        #endregion
    }
}
