/*
 * Describes one input of a cost object: its names, data type and units, risk range and flags,
 * country, economic base year, user-entered value and calculators. FromXML fills the fields from a
 * node. For currency data types it then rewrites Country to a country id and adjusts Units for
 * that country, falling back to the project's default country when the stored one is not found.
 * ToXML writes the same child elements back under a CostObjectInput element, then the nested
 * UserValue, Notes and Calculators.
 */
using System;
using System.Xml;
using System.Globalization;

namespace EvroRix
{
	public class CostObjectInput
	{
		#region data members
		private string m_name = "";
		private string m_shortName = "";
		private string m_dataType = "";
		private string m_units = "";
		private bool m_inherited;
		private bool m_inheritanceAvailable;

		private bool m_riskInput;
		private bool m_applyRisk;
		private bool m_riskAutoCalc;
		private bool m_calibrated;
		private double m_optimisticValue;
		private double m_pessimisticValue;

		private string m_country = "";
		private System.DateTime m_economicBaseYear = DateTime.MinValue;

		/// <summary>
		/// Created up front because FromXML fills this existing instance rather than replacing it.
		/// </summary>
		private InputUserValue m_userValue = new InputUserValue();
		private bool m_visibleFlag;
		private string m_notes;
		private Calculators m_calculators = new Calculators();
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

		public bool Inherited
		{
			get{return m_inherited;}
			set{m_inherited = value;}
		}

		public bool RiskInput
		{
			get{return m_riskInput;}
			set{m_riskInput = value;}
		}
		public bool ApplyRisk
		{
			get{return m_applyRisk;}
			set{m_applyRisk = value;}
		}
		public bool RiskAutoCalc
		{
			get{return m_riskAutoCalc;}
			set{m_riskAutoCalc = value;}
		}

		public bool Calibrated
		{
			get{return m_calibrated;}
			set{m_calibrated = value;}
		}

		public double OptimisticValue
		{
			get{return m_optimisticValue;}
			set{m_optimisticValue = value;}
		}
		public double PessimisticValue
		{
			get{return m_pessimisticValue;}
			set{m_pessimisticValue = value;}
		}

		public string Country
		{
			get{return m_country;}
			set{m_country = value;}
		}

		public System.DateTime EconomicBaseYear
		{
			get{return m_economicBaseYear;}
			set{m_economicBaseYear = value;}
		}

		public InputUserValue UserValue
		{
			get{return m_userValue;}
			set{m_userValue = value;}
		}

		public string Notes
		{
			get{return m_notes;}
			set{m_notes = value;}
		}

		public bool VisibleFlag
		{
			get{return m_visibleFlag;}
			set{m_visibleFlag = value;}
		}

		public Calculators Calculators
		{
			get{return m_calculators;}
			set{m_calculators = value;}
		}
		#endregion


		public void FromXML(XmlNode inputNode)
		{
			if (inputNode == null) return;

			// A separator node leaves every field unchanged. On a new instance VisibleFlag stays
			// false, so CostObjectInputs.FromXML drops it.
			if (GlobalDefinitions.GetBooleanNodeValue(inputNode, "IsSeparator"))
				return;

			m_name = GlobalDefinitions.GetTextNodeValue(inputNode, "Name");
			m_shortName = GlobalDefinitions.GetTextNodeValue(inputNode, "ShortName");
			m_dataType = GlobalDefinitions.GetTextNodeValue(inputNode, "DataType");
			m_units = GlobalDefinitions.GetTextNodeValue(inputNode, "Units");
			m_inherited = GlobalDefinitions.GetBooleanNodeValue(inputNode, "Inherited");
			m_riskInput = GlobalDefinitions.GetBooleanNodeValue(inputNode, "RiskInput");
			m_applyRisk = GlobalDefinitions.GetBooleanNodeValue(inputNode, "ApplyRisk");
			m_riskAutoCalc = GlobalDefinitions.GetBooleanNodeValue(inputNode, "RiskAutoCalc");
			m_optimisticValue = GlobalDefinitions.GetDoubleNodeValue(inputNode, "OptimisticValue");
			m_pessimisticValue = GlobalDefinitions.GetDoubleNodeValue(inputNode, "PessimisticValue");
			m_calibrated = GlobalDefinitions.GetBooleanNodeValue(inputNode, "Calibrated");
			m_country = GlobalDefinitions.GetTextNodeValue(inputNode, "Country");
			m_economicBaseYear = GlobalDefinitions.GetDateNodeValue(inputNode, "EconomicBaseYear");
			m_visibleFlag = GlobalDefinitions.GetBooleanNodeValue(inputNode, "VisibleFlag");


			// With no UserValue child this is null, and InputUserValue.FromXML then leaves the
			// user value as it was.
			XmlNode userValueNode = inputNode.SelectSingleNode("UserValue");
			m_userValue.FromXML(userValueNode);

			m_notes = GlobalDefinitions.GetTextNodeValue(inputNode, "Notes");

			// Runs after Country and Units are read, because it rewrites both. The stored country
			// text is looked up as an id, and the project's default country code is used when that
			// id matches nothing.
			if (ApplicationSpace.Workspace.DataTypes.IsCurrency(m_dataType))
			{
				Country country = ApplicationSpace.Workspace.Countries.GetCountryById(m_country);
				if (country == null)
				{
					country = ApplicationSpace.Workspace.Countries.GetCountry(ApplicationSpace.Workspace.Project.DefaultCountryCode);
				}
				// Country is stored as invariant-culture text, so the same id string results
				// whatever the current culture.
				m_country = country.CountryId.ToString(CultureInfo.InvariantCulture);
				m_units = ApplicationSpace.Workspace.GetAdjustCurrencyUnit(m_units, country.CountryCode);
			}

			XmlNode calculatorsNode = inputNode.SelectSingleNode("Calculators");
			m_calculators.FromXML(calculatorsNode);

		}

		public void ToXML(XmlWriter writer)
		{
			// A null writer writes nothing.
			if (writer == null) return;

			// IsSeparator is not written, so a saved input always reads back as a normal input.
			writer.WriteStartElement("CostObjectInput");
			GlobalDefinitions.WriteXMLElementValue(writer, "Name", m_name);
			GlobalDefinitions.WriteXMLElementValue(writer, "ShortName", m_shortName);
			GlobalDefinitions.WriteXMLElementValue(writer, "DataType", m_dataType);
			GlobalDefinitions.WriteXMLElementValue(writer, "Units", m_units);
			GlobalDefinitions.WriteXMLElementValue(writer, "Inherited", m_inherited);
			GlobalDefinitions.WriteXMLElementValue(writer, "RiskInput", m_riskInput);
			GlobalDefinitions.WriteXMLElementValue(writer, "ApplyRisk", m_applyRisk);
			GlobalDefinitions.WriteXMLElementValue(writer, "RiskAutoCalc", m_riskAutoCalc);
			GlobalDefinitions.WriteXMLElementValue(writer, "OptimisticValue", m_optimisticValue);
			GlobalDefinitions.WriteXMLElementValue(writer, "PessimisticValue", m_pessimisticValue);
			GlobalDefinitions.WriteXMLElementValue(writer, "Country", m_country);
			GlobalDefinitions.WriteXMLElementValue(writer, "EconomicBaseYear", m_economicBaseYear);
			GlobalDefinitions.WriteXMLElementValue(writer, "VisibleFlag", m_visibleFlag);
			GlobalDefinitions.WriteXMLElementValue(writer, "Calibrated", m_calibrated);
			m_userValue.ToXML(writer);

			GlobalDefinitions.WriteXMLElementValue(writer, "Notes", m_notes);
			m_calculators.ToXML(writer);
			writer.WriteEndElement();
		}

	}
}
