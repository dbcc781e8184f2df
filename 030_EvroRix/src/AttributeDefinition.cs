/*
 * Holds the metadata for one kind of attribute and round-trips it through XML: its data type,
 * numeric range, maximum length, units, decimals and default value. AttributeDefinition.FromXML
 * reads each field from a child element of the same name. ToXML writes them back in a fixed order
 * inside an AttributeDefinition element. AttributeDefinitions keys the definitions by InternalName
 * in an OrderedDictionary, so reading builds the collection in document order and writing emits it
 * in that same insertion order.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Windows.Forms;
using System.Xml;

namespace EvroRix
{
  public class AttributeDefinition
  {
    /// <summary>
    /// Key under which AttributeDefinitions stores this definition, so two definitions with the
    /// same value cannot both sit in one collection.
    /// </summary>
    private string m_internalName = "";
    private bool m_isTemporal;
    private string m_dataType = "Number";
    /// <summary>
    /// The default range spans plus and minus 999999999.0, and SetDefaultValues restores these same
    /// bounds, so the initialisers here and that method have to be changed together.
    /// </summary>
    private double m_minimumValue = -999999999.0;
    private double m_maximumValue = 999999999.0;
    private int m_maximumLength;
    private string m_name = "";
    private string m_units = "";
    private int m_numberOfDecimals = 2;
    private string m_defaultValue = "";
    private bool m_isYearlySpread;

    /// <summary>
    /// Restores every field to the values the field declarations start with. FromXML calls it
    /// before reading, so a reused object carries nothing over from an earlier load.
    /// </summary>
    public void SetDefaultValues()
    {
      m_internalName = "";
      m_isTemporal = false;
      m_dataType = "Number";
      m_minimumValue = -999999999.0;
      m_maximumValue = 999999999.0;
      m_maximumLength = 0;
      m_name = "";
      m_units = "";
      m_numberOfDecimals = 2;
      m_defaultValue = "";
      m_isYearlySpread = false;
    }

    public string InternalName
    {
      get { return m_internalName; }
      set { m_internalName = value; }
    }

    public bool IsTemporal
    {
      get { return m_isTemporal; }
      set { m_isTemporal = value; }
    }

    public string DataType
    {
      get { return m_dataType; }
      set { m_dataType = value; }
    }

    public double MinimumValue
    {
      get { return m_minimumValue; }
      set { m_minimumValue = value; }
    }
    
    public double MaximumValue
    {
      get { return m_maximumValue; }
      set { m_maximumValue = value; }
    }

    public int MaximumLength
    {
      get { return m_maximumLength; }
      set { m_maximumLength = value; }
    }

    public string Name
    {
      get { return m_name; }
      set { m_name = value; }
    }

    public string Units
    {
      get { return m_units; }
      set { m_units = value; }
    }

    public int NumberOfDecimals
    {
      get { return m_numberOfDecimals; }
      set { m_numberOfDecimals = value; }
    }

    public string DefaultValue
    {
      get { return m_defaultValue; }
      set { m_defaultValue = value; }
    }

    public bool IsYearlySpread
    {
      get { return m_isYearlySpread; }
      set { m_isYearlySpread = value; }
    }

    public void FromXML(XmlNode attributeDefNode)
    {
      // A null node leaves the current values untouched, even on a reused object, because the
      // reset only runs after this check.
      if (attributeDefNode == null) return;
      SetDefaultValues();
      m_internalName = GlobalDefinitions.GetTextNodeValue(attributeDefNode, "InternalName");
      m_isTemporal = GlobalDefinitions.GetBooleanNodeValue(attributeDefNode, "IsTemporal");
      m_dataType = GlobalDefinitions.GetTextNodeValue(attributeDefNode, "DataType");
      m_minimumValue = GlobalDefinitions.GetDoubleNodeValue(attributeDefNode, "MinimumValue");
      m_maximumValue = GlobalDefinitions.GetDoubleNodeValue(attributeDefNode, "MaximumValue");
      m_maximumLength = GlobalDefinitions.GetIntNodeValue(attributeDefNode, "MaximumLength");
      m_name = GlobalDefinitions.GetTextNodeValue(attributeDefNode, "Name");
      m_units = GlobalDefinitions.GetTextNodeValue(attributeDefNode, "Units");
      m_numberOfDecimals = GlobalDefinitions.GetIntNodeValue(attributeDefNode, "NumberOfDecimals");
      m_defaultValue = GlobalDefinitions.GetTextNodeValue(attributeDefNode, "DefaultValue");
      m_isYearlySpread = GlobalDefinitions.GetBooleanNodeValue(attributeDefNode, "IsYearlySpread");
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("AttributeDefinition");
      GlobalDefinitions.WriteXMLElementValue(writer, "InternalName", m_internalName);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsTemporal", m_isTemporal);
      GlobalDefinitions.WriteXMLElementValue(writer, "DataType", m_dataType);
      GlobalDefinitions.WriteXMLElementValue(writer, "MinimumValue", m_minimumValue);
      GlobalDefinitions.WriteXMLElementValue(writer, "MaximumValue", m_maximumValue);
      GlobalDefinitions.WriteXMLElementValue(writer, "MaximumLength", m_maximumLength);
      GlobalDefinitions.WriteXMLElementValue(writer, "Name", m_name);
      GlobalDefinitions.WriteXMLElementValue(writer, "Units", m_units);
      GlobalDefinitions.WriteXMLElementValue(writer, "NumberOfDecimals", m_numberOfDecimals);
      GlobalDefinitions.WriteXMLElementValue(writer, "DefaultValue", m_defaultValue);
      // IsTemporal passes the bool itself, but this flag is converted first, so the writer
      // receives 1 for true and 0 for false.
      GlobalDefinitions.WriteXMLElementValue(writer, "IsYearlySpread", Convert.ToInt32(m_isYearlySpread));
      writer.WriteEndElement();
    }
  }

  public class AttributeDefinitions : OrderedDictionary
  {
    public void FromXML(XmlNode attributeDefintionsNode)
    {
      if (attributeDefintionsNode == null) return;

      // Only direct AttributeDefinition children are selected. The loop appends to the existing
      // contents without clearing them, so loading twice merges the two sets.
      XmlNodeList attributeDefinitionNodes = attributeDefintionsNode.SelectNodes("AttributeDefinition");
      foreach (XmlNode attributeDefinitionNode in attributeDefinitionNodes)
      {
        AttributeDefinition attributeDefinition = new AttributeDefinition();
        attributeDefinition.FromXML(attributeDefinitionNode);
        // On a duplicate InternalName the first definition read is kept and later ones are
        // skipped, since OrderedDictionary.Add would throw on a repeated key.
        if (!Contains(attributeDefinition.InternalName))
        {
          // Add attributeDefinition to collection
          Add(attributeDefinition.InternalName, attributeDefinition);
        }
      }
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;
      
      writer.WriteStartElement("AttributeDefinitions");

      // The enumerator follows insertion order, so definitions are written in the order they were
      // read or added.
      IDictionaryEnumerator enumerator = this.GetEnumerator();
      while (enumerator.MoveNext())
      {
        AttributeDefinition attributeDefinition = (AttributeDefinition)enumerator.Value;
        attributeDefinition.ToXML(writer);
      }

      writer.WriteEndElement();
    }
  }
}
