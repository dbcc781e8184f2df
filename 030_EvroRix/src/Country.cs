namespace EvroRix {
	/// <summary>
	/// The Country class defines a country.
	/// </summary>
	public class Country {
        #region Properties (7) 

        /// <summary>
        /// Gets or sets the country id.
        /// </summary>
        public int CountryId {
            get { return m_countryId; }
            set { m_countryId = value; }
        }


        /// <summary>
        /// Gets or sets the country code.
        /// </summary>
        public string CountryCode {
            get { return m_countryCode; }
            set { m_countryCode = value; }
        }


        /// <summary>
        /// Gets or sets the ms code.
        /// </summary>
        public int MSCode {
            get { return m_msCode; }
            set { m_msCode = value; }
        }


        /// <summary>
        /// Gets or sets the currency code.
        /// </summary>
        public string CurrencyCode {
            get { return m_currencyCode; }
            set { m_currencyCode = value; }
        }


        /// <summary>
        /// Gets or sets the country name.
        /// </summary>
        public string CountryName {
            get { return m_countryName; }
            set { m_countryName = value; }
        }


        /// <summary>
        /// Gets or sets the currency name.
        /// </summary>
        public string CurrencyName {
            get { return m_currencyName; }
            set { m_currencyName = value; }
        }


        /// <summary>
        /// Gets or sets the currency symbol.
        /// </summary>
        public string CurrencySymbol {
            get { return m_currencySymbol; }
            set { m_currencySymbol = value; }
        }

        #endregion Properties 

        #region Fields (7) 

        /// <summary>
        /// Ids start at -1 and strings at empty, so a Country that was never filled from a row has
        /// no null members and an id no loaded row should match.
        /// </summary>
        private int m_countryId=-1;
        private string m_countryCode="";
        /// <summary>
        /// This is -1 until set from the MSCode column. As with CountryId, it is filled through
        /// Convert.ToInt16, so it stays within the Int16 range.
        /// </summary>
        private int m_msCode=-1;
        private string m_currencyCode="";
        private string m_countryName="";
        private string m_currencyName="";
        private string m_currencySymbol="";

        #endregion Fields 

        #region Constructors (1) 

        /// <summary>
        /// Initializes a new instance of the Country class.
        /// </summary>
        public Country() {
		}

        #endregion Constructors 
	}
}
