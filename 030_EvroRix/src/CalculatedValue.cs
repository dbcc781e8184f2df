/*
 * Holds a computed result: an algorithm name, a total kept as text, a first period and a list of
 * per-period values. It reads and writes these as a CalculatedValue XML element whose child names
 * match on both sides, so ToXML output can be read back by FromXML.
 */
using System;
using System.Collections.Generic;

using System.Xml;

namespace EvroRix
{
	public class CalculatedValue
	{
		private string m_algorithm = "";
		private string m_total = "";
		private System.DateTime m_firstPeriod = DateTime.MinValue;
		private List<double> m_temporalDataValues = new List<double>();


		/// <summary>
		/// The list is cleared in place, so any caller still holding the old list sees it emptied.
		/// </summary>
		public void SetDefaultValues()
		{
			m_algorithm = "";
			m_total = "";
			m_firstPeriod = DateTime.MinValue;
			m_temporalDataValues.Clear();
		}


		public string Algorithm
		{
			get{return m_algorithm;}
			set{m_algorithm = value;}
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

		public void FromXML(XmlNode calculatedValueNode)
		{
			// A null node returns before the reset, so a missing element leaves the previous
			// values intact.
			if (calculatedValueNode == null) return;

			SetDefaultValues();

			m_algorithm = GlobalDefinitions.GetTextNodeValue(calculatedValueNode, "Algorithm");
			m_total = GlobalDefinitions.GetTextNodeValue(calculatedValueNode, "Total");

			m_firstPeriod = GlobalDefinitions.GetDateNodeValue(calculatedValueNode, "FirstPeriod");
			// The list read here replaces the field, so it is a different object from the one
			// SetDefaultValues cleared.
			m_temporalDataValues = GlobalDefinitions.GetTemporalDataValues(calculatedValueNode);
		}


		public void ToXML(XmlWriter writer)
		{
			// A null writer writes nothing.
			if (writer == null) return;

			writer.WriteStartElement("CalculatedValue");
			GlobalDefinitions.WriteXMLElementValue(writer, "Algorithm", m_algorithm);
			GlobalDefinitions.WriteXMLElementValue(writer, "Total", m_total);
			GlobalDefinitions.WriteXMLElementValue(writer, "FirstPeriod", m_firstPeriod);
			GlobalDefinitions.WriteTemporalDataValues(writer, m_temporalDataValues);
			writer.WriteEndElement();
		}
	}
}
