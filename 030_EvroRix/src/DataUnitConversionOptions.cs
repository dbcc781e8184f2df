/*
 * Holds a country code, a units string and an integer EBY for a data unit conversion. The
 * parameterless constructor calls Clear, so a default instance starts with empty strings and zero
 * rather than nulls.
 */
namespace EvroRix
{
    class DataUnitConversionOptions
    {
        private string m_countryCode;
        private string m_units;
        private int m_eby;

        public DataUnitConversionOptions(string countryCode, string units, int eby)
        {
            m_countryCode = countryCode;
            m_units = units;
            m_eby = eby;
        }

        public DataUnitConversionOptions()
        {
            Clear();
        }

        public string Units { get => m_units; set => m_units = value; }
        public string CountryCode { get => m_countryCode; set => m_countryCode = value; }
        public int EBY { get => m_eby; set => m_eby = value; }

        public void Clear()
        {
            m_countryCode = "";
            m_units = "";
            m_eby = 0;
        }
    }
}
