/*
 * Describes one output of a cost object: its names, data type and units, output year, country,
 * visibility and calculated value. FromXML reads these from a node, skipping separator nodes. For
 * currency data types it replaces Country with a resolved country id and adjusts Units for that
 * country, using the project's default country when the stored one is not found. The nested
 * CalculatedValue is then read from its own child element. ToXML writes the same fields back under
 * a CostObjectOutput element, followed by the calculated value, so saved output can be reloaded by
 * FromXML.
 */
using System;
using System.Xml;
using System.Globalization;

namespace EvroRix
{
	public class CostObjectOutput
	{
		#region data members
		private string m_name = "";
        private string m_shortName = "";
        private string m_dataType = "";
        private string m_units = "";
		private System.DateTime m_outputYear = DateTime.MinValue;
		private string m_country = "";
        /// <summary>
        /// Created up front because FromXML fills this existing instance rather than replacing it.
        /// </summary>
        private CalculatedValue m_calculatedValue = new CalculatedValue();
        private bool m_visibleFlag;
		#endregion

		#region properties
		public string Name
		{
			get{return m_name;}
			set{m_name = value;}
		}

		public string ShortName
		{
			get{return m_shortName;}
			set{m_shortName = value;}
		}

		public string DataType
		{
			get{return m_dataType;}
			set{m_dataType = value;}
		}

		public string Units
		{
			get{return m_units;}
			set{m_units = value;}
		}

		public DateTime OutputYear
		{
			get{return m_outputYear;}
			set{m_outputYear = value;}
		}

		public string Country
		{
			get{return m_country;}
			set{m_country = value;}
		}

		public bool VisibleFlag
		{
			get{return m_visibleFlag;}
			set{m_visibleFlag = value;}
		}

		public CalculatedValue CalculatedValue
		{
			get{return m_calculatedValue;}
			set{m_calculatedValue = value;}
		}

		#endregion

        public void FromXML(XmlNode outputNode)
        {
            if (outputNode == null) return;

            // A separator node leaves every field unchanged, and VisibleFlag stays false on a new
            // instance, so CostObjectOutputs drops it.
            if (GlobalDefinitions.GetBooleanNodeValue(outputNode, "IsSeparator"))
                return;

            m_name = GlobalDefinitions.GetTextNodeValue(outputNode, "Name");
            m_shortName = GlobalDefinitions.GetTextNodeValue(outputNode, "ShortName");
            m_dataType = GlobalDefinitions.GetTextNodeValue(outputNode, "DataType");
            m_units = GlobalDefinitions.GetTextNodeValue(outputNode, "Units");
            m_outputYear = GlobalDefinitions.GetDateNodeValue(outputNode, "OutputYear");
            m_country = GlobalDefinitions.GetTextNodeValue(outputNode, "Country");
            m_visibleFlag = GlobalDefinitions.GetBooleanNodeValue(outputNode, "VisibleFlag");

            // Runs after Country and Units are read, because it rewrites both. The stored text is
            // looked up as a country id and falls back to the project default country code.
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(m_dataType))
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountryById(m_country);
                if (country == null)
                {
                    country = ApplicationSpace.Workspace.Countries.GetCountry(ApplicationSpace.Workspace.Project.DefaultCountryCode);
                }
                m_country = country.CountryId.ToString(CultureInfo.InvariantCulture);
                m_units = ApplicationSpace.Workspace.GetAdjustCurrencyUnit(m_units, country.CountryCode);
            }

            // With no CalculatedValue child this is null, and CalculatedValue.FromXML then leaves
            // the value as it was.
            XmlNode calculatedValueNode = outputNode.SelectSingleNode("CalculatedValue");
            m_calculatedValue.FromXML(calculatedValueNode);
        }

        public void ToXML(XmlWriter writer)
        {
            if (writer == null) return;

            // IsSeparator is not written, so a saved output always reads back as a normal output.
            writer.WriteStartElement("CostObjectOutput");
            GlobalDefinitions.WriteXMLElementValue(writer, "Name", m_name);
            GlobalDefinitions.WriteXMLElementValue(writer, "ShortName", m_shortName);
            GlobalDefinitions.WriteXMLElementValue(writer, "DataType", m_dataType);
            GlobalDefinitions.WriteXMLElementValue(writer, "Units", m_units);
            GlobalDefinitions.WriteXMLElementValue(writer, "OutputYear", m_outputYear);
            GlobalDefinitions.WriteXMLElementValue(writer, "Country", m_country);
            GlobalDefinitions.WriteXMLElementValue(writer, "VisibleFlag", m_visibleFlag);
            m_calculatedValue.ToXML(writer);
            writer.WriteEndElement();
        }
		
	}
}
