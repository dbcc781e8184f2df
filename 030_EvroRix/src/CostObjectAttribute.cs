/*
 * Reads and writes the attribute values stored on each cost object, which pair with the project's
 * attribute definitions. CostObjectAttribute holds an internal name, a user value of algorithm and
 * total, units, lock, notes, country and economic base year. While loading, it replaces a country
 * code that is not found with the project's default. CostObjectAttributes loads each Attribute
 * element, requires a matching definition in the project's TempAttributeDefinitions, fills in a
 * base year for currency-typed attributes, and keys the results by internal name in insertion
 * order.
 */
using System;
using System.Xml;
using System.Collections.Specialized;
using System.Collections;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Globalization;

namespace EvroRix
{
  /// <summary>
  /// Algorithm and total strings, written as the attribute's UserValue element.
  /// </summary>
  public class AttributeUserValue
  {
    private string m_algorithm = "";
    private string m_total = "";

    public void SetDefaultValues()
    {
      m_algorithm = "";
      m_total = "";
    }

    /// <summary>
    /// Get or set the algorithm
    /// </summary>
    public string Algorithm
    {
      get { return m_algorithm; }
      set { m_algorithm = value; }
    }

    /// <summary>
    /// Get or set the total
    /// </summary>
    public string Total
    {
      get { return m_total; }
      set { m_total = value; }
    }

    /// <summary>
    /// A null node, for example an attribute without a UserValue child, leaves both strings
    /// unchanged. Otherwise both strings are reset and then read again.
    /// </summary>
    public void FromXML(XmlNode userValueNode)
    {
      if (userValueNode == null) return;
      SetDefaultValues();

      m_algorithm = GlobalDefinitions.GetTextNodeValue(userValueNode, "Algorithm");
      m_total = GlobalDefinitions.GetTextNodeValue(userValueNode, "Total");
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("UserValue");
      GlobalDefinitions.WriteXMLElementValue(writer, "Algorithm", m_algorithm);
      GlobalDefinitions.WriteXMLElementValue(writer, "Total", m_total);
      writer.WriteEndElement();
    }
  }

  public class CostObjectAttribute
  {
    /// <summary>
    /// Key used both in CostObjectAttributes and to look up the matching AttributeDefinition.
    /// </summary>
    private string m_internalName;
    private AttributeUserValue m_userValue = new AttributeUserValue();
    private string m_units = "";
    private bool m_lock;
    private string m_notes;
    private string m_country = "";
    /// <summary>
    /// DateTime.MinValue means no base year, and CostObjectAttributes.FromXML replaces it for
    /// currency attributes.
    /// </summary>
    private DateTime m_economicBaseYear = DateTime.MinValue;
    
    
    public string InternalName
    {
      get { return m_internalName; }
      set { m_internalName = value; }
    }

    /// <summary>
    /// User value
    /// </summary>
    public AttributeUserValue UserValue
    {
      get { return m_userValue; }
      set { m_userValue = value; }
    }

    /// <summary>
    /// Units
    /// </summary>
    public string Units
    {
      get { return m_units; }
      set { m_units = value; }
    }

    /// <summary>
    /// Lock
    /// </summary>
    public bool Lock
    {
      get { return m_lock; }
      set { m_lock = value; }
    }

    /// <summary>
    /// Notes
    /// </summary>
    public string Notes
    {
      get { return m_notes; }
      set { m_notes = value; }
    }

    /// <summary>
    /// Get or set the country
    /// </summary>
    public string Country
    {
      get { return m_country; }
      set { m_country = value; }
    }

    /// <summary>
    /// Get or set the economic base year
    /// </summary>
    public DateTime EconomicBaseYear
    {
      get { return m_economicBaseYear; }
      set { m_economicBaseYear = value; }
    }
    
    /// <summary>
    /// Nothing is reset first. Every scalar field is overwritten, while UserValue keeps its old
    /// values when there is no UserValue child.
    /// </summary>
    public void FromXML(XmlNode attributeNode)
    {
      if (attributeNode == null) return;

      m_internalName = GlobalDefinitions.GetTextNodeValue(attributeNode, "InternalName");
      XmlNode userValueNode = attributeNode.SelectSingleNode("UserValue");
      m_userValue.FromXML(userValueNode);
      m_units = GlobalDefinitions.GetTextNodeValue(attributeNode, "Units");
      m_lock = GlobalDefinitions.GetBooleanNodeValue(attributeNode, "Lock");
      m_notes = GlobalDefinitions.GetTextNodeValue(attributeNode, "Notes");
      m_country = GlobalDefinitions.GetTextNodeValue(attributeNode, "Country");
      // Country is held as a numeric code in a string. Text that is not an integer is treated
      // like a code that is not in the country list.
      if (!string.IsNullOrEmpty(m_country))
      {
        // Ensure that a valid country code is stored in the Cost Object object.
        Country country = ApplicationSpace.Workspace.Countries.GetCountryById(m_country);
        // Example: if the stored code is not found, the project's DefaultCountryCode is looked up,
        // and its CountryId, formatted with the invariant culture, replaces the stored text. A
        // later save then writes the default code instead.
        if (country == null)
        {
          country = ApplicationSpace.Workspace.Countries.GetCountry(ApplicationSpace.Workspace.Project.DefaultCountryCode);
          m_country = country.CountryId.ToString(CultureInfo.InvariantCulture);
        }
      }
      // Read last, after the country check. A DateTime.MinValue result is later replaced by
      // CostObjectAttributes.FromXML when the data type is a currency.
      m_economicBaseYear = GlobalDefinitions.GetDateNodeValue(attributeNode, "EconomicBaseYear");
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("Attribute");
      GlobalDefinitions.WriteXMLElementValue(writer, "InternalName", m_internalName);

      m_userValue.ToXML(writer);
      GlobalDefinitions.WriteXMLElementValue(writer, "Units", m_units);
      GlobalDefinitions.WriteXMLElementValue(writer, "Lock", m_lock);
      GlobalDefinitions.WriteXMLElementValue(writer, "Notes", m_notes);
      GlobalDefinitions.WriteXMLElementValue(writer, "Country", m_country);
      GlobalDefinitions.WriteXMLElementValue(writer, "EconomicBaseYear", m_economicBaseYear);

      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// Attributes of one cost object, keyed by InternalName and kept in insertion order.
  /// </summary>
  public class CostObjectAttributes : OrderedDictionary
  {
    public void FromXML(XmlNode attributesNode)
    {
      if (attributesNode == null) return;

      XmlNodeList attributeNodes = attributesNode.SelectNodes("Attribute");
      foreach (XmlNode attributeNode in attributeNodes)
      {
        CostObjectAttribute attribute = new CostObjectAttribute();
        attribute.FromXML(attributeNode);
        
        // do not overlook attributes with an internalname that does not exist in the project.
        AttributeDefinition attributeDefinition = (AttributeDefinition)ApplicationSpace.Workspace.Project.TempAttributeDefinitions[attribute.InternalName];
        // A name with no definition aborts the whole load with an exception. Attributes already
        // added in this call stay in the collection, and the remaining elements are not read.
        if (attributeDefinition == null)
        {
          throw (new Exception("AttributeDefinition: \"" + attribute.InternalName + "\" is not found!"));
        }
        
        // Example: a currency attribute read with EconomicBaseYear at DateTime.MinValue gets
        // DateTime.Now, the local date and time of loading. Non-currency attributes keep MinValue.
        if (attribute.EconomicBaseYear == DateTime.MinValue && ApplicationSpace.Workspace.DataTypes.IsCurrency(attributeDefinition.DataType))
        {
          attribute.EconomicBaseYear = DateTime.Now;
        }
        // This empty-name check runs only after the definition lookup has passed. A repeated
        // non-empty name makes Add throw.
        if (attribute.InternalName != "")
          Add(attribute.InternalName, attribute);
      }
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;
      
      writer.WriteStartElement("Attributes");

      // Insertion order drives write order, so attributes are saved in the order they were loaded
      // or added.
      IDictionaryEnumerator enumerator = this.GetEnumerator();
      while (enumerator.MoveNext())
      {
        CostObjectAttribute attribute = (CostObjectAttribute)enumerator.Value;
        attribute.ToXML(writer);
      }

      writer.WriteEndElement();
    }

    /// <summary>
    /// Removes by InternalName. OrderedDictionary.Remove leaves the collection unchanged when the
    /// key is absent, and an empty name is skipped because such attributes are never added.
    /// </summary>
    public void Delete(CostObjectAttribute attribute)
    {
      if (attribute.InternalName != "")
      {
        Remove(attribute.InternalName);
      }
    }
  }
}
