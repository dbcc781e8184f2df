/*
 * Converts a numeric value from the unit, country and economic base year described by one
 * UnitConversion to those of another, and writes the result into the destination's Value.
 * ConvertUnits checks the inputs and copies the value, then scales it in order. The numerator
 * factor multiplies it. For rate types the denominator factor divides it. For currency types it
 * then applies an exchange rate (Metric kind only) and an escalation from the source year to the
 * destination year. The six lookup collections are set once in the constructor and only read
 * afterwards.
 */
using System;
using System.Data.OleDb;

namespace EvroRix
{
    public class DataUnitConversionEngine
    {
        private DataTypes m_dataTypes = null;
        private DataUnitConversions m_dataUnitConversions = null;
        private Countries m_countries = null;
        private CVFactors m_cvFactors=null;
        private ExchangeRates m_exchangeRates=null;
        private Escalations m_escalations = null;

        /// <summary>
        /// If any of these is null, ConvertUnits returns without doing anything.
        /// </summary>
        public DataUnitConversionEngine(DataTypes dataTypes, DataUnitConversions dataUnitConversions, Countries countries,
            CVFactors cvFactors, ExchangeRates exchangeRates, Escalations escalations)
        {
            m_dataTypes = dataTypes;
            m_dataUnitConversions = dataUnitConversions;
            m_countries = countries;
            m_cvFactors = cvFactors;
            m_exchangeRates = exchangeRates;
            m_escalations = escalations;

        }

        public void ConvertUnits(UnitConversion srcUNC, UnitConversion dstnUNC)
        {
            // This return and the two below leave dstnUNC.Value untouched.
            if (m_dataTypes == null || m_dataUnitConversions == null || m_countries == null ||
                m_cvFactors == null || m_exchangeRates == null || m_escalations == null ||
                srcUNC == null || dstnUNC == null)
            {
                return;
            }

            if (srcUNC.ValueTypeShortName != dstnUNC.ValueTypeShortName || srcUNC.Kind!=dstnUNC.Kind)
            {
                return;
            }

            // The dictionary indexers throw KeyNotFoundException when the short name is not a
            // loaded value type.
            int valueType = m_dataTypes.ShortNameToValueTypeDict[srcUNC.ValueTypeShortName];
            GlobalDefinitions.IntrinsicTypeEnum intrisicType = m_dataTypes.ValueTypeToIntrinsicTypeDict[valueType];

            //Do nothing for other types.
            if (intrisicType != GlobalDefinitions.IntrinsicTypeEnum.Double && intrisicType != GlobalDefinitions.IntrinsicTypeEnum.Long)
            {
                return;
            }

            // The later (double) casts unbox Value, so the source must hold a boxed double; a
            // boxed Int64 throws InvalidCastException, even for Long types.
            dstnUNC.Value = srcUNC.Value;

            DataType dataType = m_dataTypes.DataTypeDict[valueType];

            if (m_dataTypes.IsCurrency(valueType))
            {
                // A missing source year is replaced with the current date, which changes the
                // caller's srcUNC. A missing destination year throws instead.
                if (srcUNC.EconomicBaseYear == System.DateTime.MinValue)
                {
                    srcUNC.EconomicBaseYear = System.DateTime.Now;
                }
                if (dstnUNC.EconomicBaseYear == System.DateTime.MinValue)
                {
                    throw new Exception("Invalid economic base year!!!");
                }
            }

            //create numerator options. For non-rate unit, the numerator is the data unit
            DataUnitConversionOptions srcoptions = new DataUnitConversionOptions();
            DataUnitConversionOptions dstoptions = new DataUnitConversionOptions();

            DataUnitConversionOptions srcoptionsN = new DataUnitConversionOptions();
            DataUnitConversionOptions dstoptionsN = new DataUnitConversionOptions();

            CreateDataUnitConversionOptions(srcUNC, dstnUNC, dataType, ref srcoptions, ref dstoptions, true);
            dstnUNC.Value = (double)dstnUNC.Value * GetConversionFactorInternal(dataType, dstnUNC.Kind, srcoptions, dstoptions,true);

            //if it's rate, create denominator options and do conversion for it.
            if (m_dataTypes.IsRate(valueType))
            {
                CreateDataUnitConversionOptions(srcUNC, dstnUNC, dataType, ref srcoptionsN, ref dstoptionsN, false);
                dstnUNC.Value = (double)dstnUNC.Value / GetConversionFactorInternal(dataType, dstnUNC.Kind, srcoptionsN, dstoptionsN,false);
            }

            //apply country and EBY factors for currency
            if (m_dataTypes.IsCurrency(valueType))
            {
                // Converts to db metric if necessary
                if (srcUNC.Kind == GlobalDefinitions.Kind.Metric)
                {
                    dstnUNC.Value = ApplyExchangeRate((double)dstnUNC.Value, srcoptions, dstoptions);
                }

                // The numerator options had dstoptions.EBY set to the source year for currency
                // parts. It is now set to the destination year so that escalation takes the value
                // from the source year to the destination year, using the destination country.
                dstoptions.EBY = dstnUNC.EconomicBaseYear.Year;
                dstnUNC.Value = ApplyEscalation((double)dstnUNC.Value, dstoptions.CountryCode,
                    srcoptions.EBY, dstoptions.EBY);
            }
        }

        /// <summary>
        /// Both option objects are cleared and then filled. EBY takes the year part of each base
        /// year.
        /// </summary>
        private void CreateDataUnitConversionOptions(UnitConversion srcUNC, UnitConversion dstnUNC, 
            DataType dataType, ref DataUnitConversionOptions srcOptions, ref DataUnitConversionOptions dstOptions, bool isNumerator)
        {
            srcOptions.Clear();
            dstOptions.Clear();

            srcOptions.CountryCode = srcUNC.CountryCode;
            srcOptions.Units = srcUNC.Unit;
            srcOptions.EBY = srcUNC.EconomicBaseYear.Year;

            DataType intrinsicDataType=null;
            if (isNumerator)
            {
                // The rate path casts Denominator to int; a null Denominator throws
                // InvalidOperationException.
                intrinsicDataType = m_dataTypes.DataTypeDict[dataType.Numerator];
            }
            else
            {
                intrinsicDataType = m_dataTypes.DataTypeDict[(int)dataType.Denominator];
            }
            

            dstOptions.CountryCode = dstnUNC.CountryCode;
            dstOptions.Units = dstnUNC.Unit;


            // For currency parts both sides use the source year, so the country factor compares
            // like years. The change of year is left to ApplyEscalation.
            if (intrinsicDataType.IsCurrency)
            {
                dstOptions.EBY = srcUNC.EconomicBaseYear.Year;
            }
            else
            {
                dstOptions.EBY = dstnUNC.EconomicBaseYear.Year;
            }
        }
        private double ApplyExchangeRate(double originalValue, DataUnitConversionOptions srcOptions, DataUnitConversionOptions dstOptions)
        {
            Country srcCountry = m_countries.GetCountry(srcOptions.CountryCode);
            Country dstCountry = m_countries.GetCountry(dstOptions.CountryCode);

            // The destination rate is divided by the source rate, each taken at its option's year.
            // For example, a destination rate of 2 and a source rate of 0.5 give ×4. GetCountry
            // results are used without a null check.
            double conversionFactor = GetExchangeRate(dstCountry.CountryId, dstOptions.EBY) / GetExchangeRate(srcCountry.CountryId, srcOptions.EBY);

            return originalValue * conversionFactor;
        }

        private double ApplyEscalation(double originalValue, string countryCode, int srcEBY, int dstEBY)
        {
            Country country = m_countries.GetCountry(countryCode);
            Escalation escalation = m_escalations.GetEscalation(country.CountryId);

            // GetFlateValue supplies the multiplier for moving between the two years, for the
            // escalation found by the country's id.
            return originalValue * escalation.GetFlateValue(srcEBY, dstEBY);
        }

        private double GetConversionFactorInternal(DataType dataType, GlobalDefinitions.Kind kind, DataUnitConversionOptions srcOptions, DataUnitConversionOptions dstOptions, bool isNumerator)
        {
            DataType inDataType = null;
            double dstFactor = 1;

            if (isNumerator)
            {
                inDataType = m_dataTypes.DataTypeDict[dataType.Numerator];
            }
            else
            {
                inDataType = m_dataTypes.DataTypeDict[(int)dataType.Denominator];
            }

            // Parts that need no conversion scale by 1.
            if (inDataType.NeedsConversion == false)
            {
                return 1;
            }
            if (inDataType.IsCurrency)
            {
                // The same country code, or Metric kind (handled later by the exchange rate),
                // scales by 1.
                if (srcOptions.CountryCode == dstOptions.CountryCode)
                {
                    return 1;
                }
                if (kind == GlobalDefinitions.Kind.Metric)
                {
                    return 1;
                }
                Country country1 = m_countries.GetCountry(srcOptions.CountryCode);
                Country country2 = m_countries.GetCountry(dstOptions.CountryCode);

                if (country1 != null && country2 != null)
                {
                    int countryId1 = country1.CountryId;
                    int countryId2 = country2.CountryId;
                    dstFactor = this.GetConversionFactor(countryId2, dstOptions.EBY);
                    // GetConversionFactor returns 1/CVFactor, so the ratio is cv(dst)/cv(src). For
                    // example, a source factor of 2 and a destination factor of 8 give 0.5/0.125 =
                    // 4.
                    return this.GetConversionFactor(countryId1, srcOptions.EBY) / dstFactor;
                }
                // Either country code not found reaches this throw.
                throw new Exception("Invalid Country");
            }
            else
            {
                // Units that match ignoring case, or an empty unit on either side, scale by 1.
                if (String.Compare(srcOptions.Units, dstOptions.Units,true) == 0 || srcOptions.Units == String.Empty || dstOptions.Units == String.Empty)
                {
                    return 1;
                }

                string srcUnits = srcOptions.Units;
                string dstUnits = dstOptions.Units;

                if (isNumerator)
                {
                    // The numerator or denominator part of each unit string is used. If the helper
                    // returns "", the whole unit string is kept.
                    string srcNumerator = GlobalDefinitions.GetNumerator(srcUnits);
                    if (srcNumerator != "")
                    {
                        srcUnits = srcNumerator;
                    }
                    string dstNumerator = GlobalDefinitions.GetNumerator(dstUnits);
                    if (dstNumerator != "")
                    {
                        dstUnits = dstNumerator;
                    }
                }
                else
                {
                    string srcDenominator = GlobalDefinitions.GetDenominator(srcUnits);
                    if (srcDenominator != "")
                    {
                        srcUnits = srcDenominator;
                    }
                    string dstDenominator = GlobalDefinitions.GetDenominator(dstUnits);
                    if (dstDenominator != "")
                    {
                        dstUnits = dstDenominator;
                    }
                }

                dstFactor = this.FindFactor(inDataType.ValueType, dstUnits);
                    // A source factor of 1000 and a destination factor of 1 give 1000. An unknown
                    // unit contributes 1.
                    return this.FindFactor(inDataType.ValueType, srcUnits) / dstFactor;
            }
        }

        private double GetConversionFactor(int countryId, int year)
        {
            // Returns the reciprocal of the stored factor. A stored 0 gives Infinity, because
            // double division does not throw.
            return 1/m_cvFactors.GetCVFactor(countryId, year);
        }
        private double GetExchangeRate(int countryId, int year)
        {
            return m_exchangeRates.GetExchangeRate(countryId, year);
        }

        private double FindFactor(int valueType, string unitString)
        {

            // An empty unit, or one with no entry for this value type, gives 1, so the value
            // passes through unscaled.
            if (unitString == "")
            {
                return 1;
            }

            DataUnitConversion duc = m_dataUnitConversions.GetDataUnitConversion(unitString, valueType);

            if (duc != null)
            {
                return duc.CVFactor;
            }

            return 1;
        }
    }
}
