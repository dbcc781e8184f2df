/*
 * Describes one unit entry, pairing a unit string with a conversion factor and display data. The
 * conversion engine gets one through DataUnitConversions.GetDataUnitConversion and reads only
 * CVFactor. It divides the source unit's factor by the destination unit's factor.
 */
using System;
using System.Data.OleDb;

//CVFactor: convert to base year and/or to metric, divided by the factor.
//          convert from base year and/or from metric, multiplier by the factor. 
namespace EvroRix
{
    public class DataUnitConversion
    {
        /// <summary>
        /// Guid.Empty and -1 below are the unset defaults.
        /// </summary>
        private System.Guid m_userId = System.Guid.Empty;
        private int m_type = -1;
        private int m_orderNum = 0;
        private string m_dataUnit = "";
        /// <summary>
        /// A default of 1 makes an entry with no factor an identity conversion. For example, a
        /// source factor of 4 and a destination factor of 2 multiply the value by 2. A factor of 0
        /// on the destination side gives Infinity or NaN, because double division does not throw.
        /// </summary>
        private double m_cvFactor = 1;
        private bool m_isDefault = false;
        private string m_convertFromShown = "";
        private string m_measurement = "";

        public System.Guid UserId
        {
            get
            {
                return m_userId;
            }
            set
            {
                this.m_userId = value;
            }
        }

        public int Type
        {
            get
            {
                return m_type;
            }
            set
            { 
                this.m_type = value;
            }
        }

        public int OrderNum
        {
            get
            {
                return m_orderNum;
            }
            set
            {
                this.m_orderNum = value;
            }
        }

        public bool IsDefault
        {
            get
            {
                return m_isDefault;
            }
            set
            {
                this.m_isDefault = value;
            }
        }

        public string DataUnit
        {
            get
            {
                return m_dataUnit;
            }
            set
            {
                this.m_dataUnit = value;
            }
        }

        public double CVFactor
        {
            get
            {
                return m_cvFactor;
            }
            set
            {
                this.m_cvFactor = value;
            }
        }

        public string ConvertFromShown
        {
            get
            {
                return m_convertFromShown;
            }
            set
            {
                this.m_convertFromShown = value;
            }
        }

        public string Measurement
        {
            get
            {
                return m_measurement;
            }
            set
            {
                this.m_measurement = value;
            }
        }
    }

}
