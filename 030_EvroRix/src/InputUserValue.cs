/*
 * Holds a value a user entered for an input: an algorithm name, a temporal scale, a total kept as
 * text, a first period and a list of per-period values. FromXML and ToXML read and write these
 * under a UserValue element using the same child names. GenerateTotalWithTemporalDataString turns
 * the value into one string. Without per-period values it gives just the total, formatted by data
 * type. With them it gives a semicolon-separated line of a scale or algorithm name, the total and
 * each period value, with numbers written in invariant round-trip form.
 */
using System;
using System.Collections.Generic;

using System.Xml;
using System.Globalization;

namespace EvroRix
{
	public class InputUserValue
	{
		private string m_algorithm = "";
		private string m_temporalScale = "";
		private string m_total = "";
		private System.DateTime m_firstPeriod = DateTime.MinValue;
		private List<double> m_temporalDataValues = new List<double>();

		/// <summary>
		/// The list is cleared in place, so a caller holding the old list through
		/// TemporalDataValues sees it emptied.
		/// </summary>
		public void SetDefaultValues()
		{
			m_algorithm = "";
			m_temporalScale = "";
			m_total = "";
			m_firstPeriod = DateTime.MinValue;
			m_temporalDataValues.Clear();
		}

		public string Algorithm
		{
			get{return m_algorithm;}
			set{m_algorithm = value;}
		}
		public string TemporalScale
		{
			get{return m_temporalScale;}
			set{m_temporalScale = value;}
		}
		public string Total
		{
			get{return m_total;}
			set{m_total = value;}
		}

		public DateTime FirstPeriod
		{
			get{return m_firstPeriod;}
			set{m_firstPeriod = value;}
		}
		public List<double> TemporalDataValues
		{
			get{return m_temporalDataValues;}
			set{m_temporalDataValues = value;}
		}

		/// <summary>
		/// With algorithm "Custom", temporal scale "Yearly", total "300" and values 100 and 200,
		/// the result is "Yearly;300;100;200". Any other algorithm puts its own name first in place
		/// of the scale.
		/// </summary>
		public string GenerateTotalWithTemporalDataString(string dataType)
		{
			string temporalDataString = "";
			if (m_temporalDataValues.Count == 0)
			{
				// The data type is compared ignoring case. Date totals are converted for the
				// current culture, and Text totals are returned unchanged.
				if (String.Compare(dataType, "Date", true) == 0)
				{
					return GlobalDefinitions.ConvertDateString(m_total, System.Globalization.CultureInfo.CurrentCulture);
				}
				else if (String.Compare(dataType, "Text", true) == 0)
				{
					return m_total;
				}
				else
				{
					double total;
					// A numeric total is normalised to invariant round-trip text, so "1,000"
					// becomes "1000". Text that does not parse is returned as it stands.
					if (double.TryParse(m_total, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out total))
					{
						return total.ToString("R", System.Globalization.CultureInfo.InvariantCulture);
					}
					return m_total;
				}
			}
			if (String.Compare(m_algorithm, "Custom", true) == 0)
			{
				temporalDataString = m_temporalScale;
			}
			else
			{
				temporalDataString = m_algorithm;
			}
			List<string> tdv = new List<string>();
			foreach (double d in m_temporalDataValues)
			{
				tdv.Add(d.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
			}

			double totalAsDouble = 0;
			// When the total does not parse as a number, only the scale or algorithm name is
			// returned and the period values are left out.
			if (double.TryParse(m_total, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out totalAsDouble))
			{
				temporalDataString = temporalDataString + ";" + totalAsDouble.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + ";";
				temporalDataString += String.Join(";", tdv.ToArray());
			}
			return temporalDataString;
		}


		public void FromXML(XmlNode userValueNode)
		{
			// A null node returns before the reset, so a missing UserValue element keeps the
			// previous values.
			if (userValueNode == null) return;

			SetDefaultValues();

			m_algorithm = GlobalDefinitions.GetTextNodeValue(userValueNode, "Algorithm");
            m_temporalScale = GlobalDefinitions.GetTextNodeValue(userValueNode, "TemporalScale");
            m_total = GlobalDefinitions.GetTextNodeValue(userValueNode, "Total");

			m_firstPeriod = GlobalDefinitions.GetDateNodeValue(userValueNode, "FirstPeriod");
			m_temporalDataValues = GlobalDefinitions.GetTemporalDataValues(userValueNode);
		}

		public void ToXML(XmlWriter writer)
		{
			// A null writer writes nothing.
			if (writer == null) return;

			writer.WriteStartElement("UserValue");
			GlobalDefinitions.WriteXMLElementValue(writer, "Algorithm", m_algorithm);
            GlobalDefinitions.WriteXMLElementValue(writer, "TemporalScale", m_temporalScale);
            GlobalDefinitions.WriteXMLElementValue(writer, "Total", m_total);
			GlobalDefinitions.WriteXMLElementValue(writer, "FirstPeriod", m_firstPeriod);

			GlobalDefinitions.WriteTemporalDataValues(writer, m_temporalDataValues);
			writer.WriteEndElement();
		}

	}
}
