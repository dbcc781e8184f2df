/*
 * Plain data holder for one exchange rate, exposed through ER and tied to a country and an
 * economic year, with no logic of its own.
 */
namespace EvroRix
{
    public class ExchangeRate
    {
        private int m_countryId;
        public int CountryId { get { return m_countryId; } set { m_countryId = value; } }

        private int m_economicYear;
        public int EconomicYear { get { return m_economicYear; } set { m_economicYear = value; } }

        private double m_excahngeRate;
        public double ER { get { return m_excahngeRate; } set { m_excahngeRate = value; } }
    }
}
