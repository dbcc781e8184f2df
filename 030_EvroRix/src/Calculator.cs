/*
 * Describes calculators as a tree of serialisable objects. A Calculator owns a short name, a data
 * string, and keyed collections of inputs and outputs; each input or output carries flags, units,
 * a start date and a nested pair of algorithm and total. Loading walks down from Calculators
 * through each Calculator and its input and output collections to the single items and their value
 * objects, each FromXML reading child elements by name from the node it is handed. Saving walks
 * the same path through ToXML with matching element names. Every collection is an
 * OrderedDictionary keyed by short name, so write order equals insertion order, and items flagged
 * as separators or lacking a short name are not stored.
 */
using System.Collections;
using System.Collections.Specialized;
using System.Windows.Forms;
using System.Xml;

namespace EvroRix
{
  /// <summary>
  /// Owns its Inputs and Outputs collections from construction. The setters replace them wholesale,
  /// and FromXML and ToXML use whichever instances are current at the time.
  /// </summary>
  public class Calculator
  {
    private string m_shortName = "";
    private string m_calculatorData = "";
    private CalculatorInputs m_inputs = new CalculatorInputs();
    private CalculatorOutputs m_outputs = new CalculatorOutputs();

    /// <summary>
    /// Get or set the short name
    /// </summary>
    public string ShortName
    {
      get { return m_shortName; }
      set { m_shortName = value; }
    }

    /// <summary>
    /// Get or set the calculatorData
    /// </summary>
    public string CalculatorData
    {
      get { return m_calculatorData; }
      set { m_calculatorData = value;   }
    }

    /// <summary>
    /// The inputs of this calculator.
    /// </summary>
    public CalculatorInputs Inputs
    {
      get
      {
        return m_inputs;
      }
      set
      {
        m_inputs = value;
      }
    }

    /// <summary>
    /// The outputs of this calculator.
    /// </summary>
    public CalculatorOutputs Outputs
    {
      get
      {
        return m_outputs;
      }
      set
      {
        m_outputs = value;
      }
    }

    /// <summary>
    /// Fields are read into this object without a reset, and inputs and outputs are added to the
    /// current collections without clearing them. A second load into the same object therefore
    /// reuses those collections, and repeated short names make OrderedDictionary.Add throw.
    /// </summary>
    public void FromXML(XmlNode calculatorNode)
    {
      if (calculatorNode == null) return;
      m_shortName = GlobalDefinitions.GetTextNodeValue(calculatorNode, "ShortName");
      m_calculatorData = GlobalDefinitions.GetTextNodeValue(calculatorNode, "CalculatorData");

      // SelectSingleNode returns null when there is no CalculatorInputs child, and the
      // collection's FromXML then returns unchanged, leaving Inputs empty on a fresh object.
      XmlNode inputsNode = calculatorNode.SelectSingleNode("CalculatorInputs");
      m_inputs.FromXML(inputsNode);

      XmlNode outputsNode = calculatorNode.SelectSingleNode("CalculatorOutputs");
      m_outputs.FromXML(outputsNode);
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      // Writes ShortName, CalculatorData, CalculatorInputs and CalculatorOutputs in that order,
      // which are the names FromXML looks up; FromXML finds each by name rather than by position.
      writer.WriteStartElement("Calculator");
      GlobalDefinitions.WriteXMLElementValue(writer, "ShortName", m_shortName);
      GlobalDefinitions.WriteXMLElementValue(writer, "CalculatorData", m_calculatorData);

      m_inputs.ToXML(writer);
      m_outputs.ToXML(writer);

      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// Calculators keyed by ShortName, kept in the order they were added.
  /// </summary>
  public class Calculators : OrderedDictionary
  {
    public void FromXML(XmlNode calculatorsNode)
    {
      if (calculatorsNode == null) return;

      XmlNodeList calculatorNodes = calculatorsNode.SelectNodes("Calculator");
      foreach (XmlNode calculatorNode in calculatorNodes)
      {
        Calculator calculator = new Calculator();
        calculator.FromXML(calculatorNode);
        // ShortName must be unique among the Calculator elements. A repeat makes Add throw an
        // ArgumentException, which stops the rest of the loop.
        this.Add(calculator.ShortName, calculator);
      }
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;
      
      writer.WriteStartElement("Calculators");

      // Enumerates in insertion order, so calculators are written in the order they were loaded or
      // added.
      IDictionaryEnumerator enumerator = this.GetEnumerator();
      while (enumerator.MoveNext())
      {
        Calculator calculator = (Calculator)enumerator.Value;
        calculator.ToXML(writer);
      }

      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// Algorithm text and total string stored under a calculator input and serialised as a UserValue
  /// element.
  /// </summary>
  public class CalculatorInputUserValue
  {
    private string m_algorithm = "";
    private string m_total = "";

    /// <summary>
    /// Empties both strings. FromXML calls it only after confirming that a node exists.
    /// </summary>
    public void SetDefaultValues()
    {
      m_algorithm = "";
      m_total = "";
    }

    /// <summary>
    /// The algorithm
    /// </summary>
    public string Algorithm
    {
      get { return m_algorithm; }
      set { m_algorithm = value; }
    }

    /// <summary>
    /// The total value calculated by the algoritm
    /// </summary>
    public string Total
    {
      get
      {
        return m_total;
      }
      set
      {
        m_total = value;
      }
    }

    /// <summary>
    /// With a null node, for example when the input has no UserValue child, the previous Algorithm
    /// and Total stay as they were.
    /// </summary>
    public void FromXML(XmlNode userValueNode)
    {
      if (userValueNode == null) return;
      SetDefaultValues();

      m_algorithm = GlobalDefinitions.GetTextNodeValue(userValueNode, "Algorithm");
      m_total = GlobalDefinitions.GetTextNodeValue(userValueNode, "Total");
    }

    /// <summary>
    /// Writes the pair as a UserValue element. CalculatorInput.ToXML calls this after its own
    /// fields, so it nests inside the CalculatorInput element.
    /// </summary>
    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("UserValue");
      GlobalDefinitions.WriteXMLElementValue(writer, "Algorithm", m_algorithm);
      GlobalDefinitions.WriteXMLElementValue(writer, "Total", m_total);
      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// One named calculator input with state flags, units, a start date and its user value.
  /// </summary>
  public class CalculatorInput
  {
    private string m_shortName = "";
    private bool m_isVisible;
    private bool m_isValid;
    private bool m_needsValidation;
    private bool m_lock;
    private string m_units = "";
    /// <summary>
    /// DateTime.MinValue marks no start date until FromXML reads one.
    /// </summary>
    private System.DateTime m_startDate = System.DateTime.MinValue;
    private CalculatorInputUserValue m_userValue = new CalculatorInputUserValue();

    /// <summary>
    /// Get or set the shortname
    /// </summary>
    public string ShortName
    {
      get { return m_shortName; }
      set { m_shortName = value; }
    }

    /// <summary>
    /// Get or set the details window visibility
    /// </summary>
    public bool IsVisible
    {
      get { return m_isVisible; }
      set { m_isVisible = value;   }
    }

    /// <summary>
    /// Get or set the valid flag
    /// </summary>
    public bool IsValid
    {
      get { return m_isValid; }
      set { m_isValid = value;   }
    }

    /// <summary>
    /// Get or set the validation need flag
    /// </summary>
    public bool NeedsValidation
    {
      get { return m_needsValidation; }
      set { m_needsValidation = value;   }
    }

    /// <summary>
    /// Get or set the lock flag
    /// </summary>
    public bool Lock
    {
      get { return m_lock; }
      set { m_lock = value;   }
    }

    /// <summary>
    /// Get or set the units
    /// </summary>
    public string Units
    {
      get { return m_units; }
      set { m_units = value;   }
    }

    /// <summary>
    /// Get or set the startdate
    /// </summary>
    public System.DateTime StartDate
    {
      get { return m_startDate; }
      set { m_startDate = value; }
    }
    /// <summary>
    /// Get or set the user value
    /// </summary>
    public CalculatorInputUserValue UserValue
    {
      get { return m_userValue; }
      set { m_userValue = value;   }
    }

    /// <summary>
    /// Separator rows return here before ShortName is read, so on a fresh object ShortName stays
    /// empty and CalculatorInputs.FromXML drops the item. Example: an element whose IsSeparator
    /// reads as true and whose ShortName is Rate still yields an empty ShortName and is skipped.
    /// </summary>
    public void FromXML(XmlNode calculatorInputNode)
    {
      if (calculatorInputNode == null) return;
      if (GlobalDefinitions.GetBooleanNodeValue(calculatorInputNode, "IsSeparator")) return;

      m_shortName = GlobalDefinitions.GetTextNodeValue(calculatorInputNode, "ShortName");
      m_isVisible = GlobalDefinitions.GetBooleanNodeValue(calculatorInputNode, "IsVisible");
      m_isValid = GlobalDefinitions.GetBooleanNodeValue(calculatorInputNode, "IsValid");
      m_needsValidation = GlobalDefinitions.GetBooleanNodeValue(calculatorInputNode, "NeedsValidation");
      m_lock = GlobalDefinitions.GetBooleanNodeValue(calculatorInputNode, "Lock");
      m_units = GlobalDefinitions.GetTextNodeValue(calculatorInputNode, "Units");
      m_startDate = GlobalDefinitions.GetDateNodeValue(calculatorInputNode, "StartDate");

      // The nested UserValue is read last. A missing one leaves the empty pair created with the
      // field.
      XmlNode userValueNode = calculatorInputNode.SelectSingleNode("UserValue");
      m_userValue.FromXML(userValueNode);
    }
    
    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      // Element names and order here mirror those FromXML reads, ending with the nested UserValue
      // element.
      writer.WriteStartElement("CalculatorInput");
      GlobalDefinitions.WriteXMLElementValue(writer, "ShortName", m_shortName);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsVisible", m_isVisible);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsValid", m_isValid);
      GlobalDefinitions.WriteXMLElementValue(writer, "NeedsValidation", m_needsValidation);
      GlobalDefinitions.WriteXMLElementValue(writer, "Lock", m_lock);
      GlobalDefinitions.WriteXMLElementValue(writer, "Units", m_units);
      GlobalDefinitions.WriteXMLElementValue(writer, "StartDate", m_startDate);

      m_userValue.ToXML(writer);
      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// Inputs keyed by ShortName, kept in insertion order.
  /// </summary>
  public class CalculatorInputs : OrderedDictionary
  {
    public void FromXML(XmlNode calculatorInputsNode)
    {
      if (calculatorInputsNode == null) return;

      XmlNodeList calculatorInputNodes = calculatorInputsNode.SelectNodes("CalculatorInput");
      foreach (XmlNode calculatorInputNode in calculatorInputNodes)
      {
        CalculatorInput input = new CalculatorInput();
        input.FromXML(calculatorInputNode);
        // Skips separators and inputs with no ShortName, which keeps the empty string out of the
        // keys. A repeated non-empty ShortName makes Add throw.
        if (input.ShortName != "")
          this.Add(input.ShortName, input);
      }
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("CalculatorInputs");

      IDictionaryEnumerator enumerator = this.GetEnumerator();
      while (enumerator.MoveNext())
      {
        CalculatorInput calculatorInput = (CalculatorInput)enumerator.Value;
        calculatorInput.ToXML(writer);
      }

      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// The same algorithm and total pair as CalculatorInputUserValue, but it belongs to an output and
  /// is written as a CalculatedValue element.
  /// </summary>
  public class CalculatorCalculatedValue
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
      set { m_total = value;   }
    }

    /// <summary>
    /// A null node, such as an output with no CalculatedValue child, leaves the current strings
    /// untouched. Otherwise both strings are reset and then read again.
    /// </summary>
    public void FromXML(XmlNode userValueNode)
    {
      if (userValueNode == null) return;
      SetDefaultValues();

      m_algorithm = GlobalDefinitions.GetTextNodeValue(userValueNode, "Algorithm");
      m_total = GlobalDefinitions.GetTextNodeValue(userValueNode, "Total");
    }

    /// <summary>
    /// CalculatorOutput.ToXML calls this last, so the CalculatedValue element nests at the end of
    /// the CalculatorOutput element.
    /// </summary>
    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("CalculatedValue");
      GlobalDefinitions.WriteXMLElementValue(writer, "Algorithm", m_algorithm);
      GlobalDefinitions.WriteXMLElementValue(writer, "Total", m_total);
      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// One named calculator output with a start date, visibility, lock, dirty, valid and changed
  /// flags, units and the calculated value.
  /// </summary>
  public class CalculatorOutput
  {
    private string m_shortName = "";
    private System.DateTime m_startDate = System.DateTime.MinValue;
    private bool m_isVisible;
    private bool m_lock;
    private bool m_isDirty;
    private bool m_isValid;
    private bool m_isChanged;
    private string m_units = "";
    private CalculatorCalculatedValue m_calculatedValue = new CalculatorCalculatedValue();

    /// <summary>
    /// Get or set the shortname
    /// </summary>
    public string ShortName
    {
      get { return m_shortName; }
      set { m_shortName = value; }
    }

    /// <summary>
    /// Get or set the startdate
    /// </summary>
    public System.DateTime StartDate
    {
      get { return m_startDate; }
      set { m_startDate = value; }
    }

    /// <summary>
    /// Get or set the details window visibility
    /// </summary>
    public bool IsVisible
    {
      get { return m_isVisible; }
      set { m_isVisible = value; }
    }

    /// <summary>
    /// Get or set the lock flag
    /// </summary>
    public bool Lock
    {
      get { return m_lock; }
      set { m_lock = value; }
    }

    /// <summary>
    /// Get or set the dirty flag
    /// </summary>
    public bool IsDirty
    {
      get { return m_isDirty; }
      set { m_isDirty = value; }
    }

    /// <summary>
    /// Get or set the valid flag
    /// </summary>
    public bool IsValid
    {
      get { return m_isValid; }
      set { m_isValid = value; }
    }

    /// <summary>
    /// Get or set the changed flag
    /// </summary>
    public bool IsChanged
    {
      get { return m_isChanged; }
      set { m_isChanged = value; }
    }

    /// <summary>
    /// Get or set the units
    /// </summary>
    public string Units
    {
      get { return m_units; }
      set { m_units = value; }
    }

    /// <summary>
    /// Get or set the calculatedvalue
    /// </summary>
    public CalculatorCalculatedValue CalculatedValue
    {
      get { return m_calculatedValue; }
      set { m_calculatedValue = value; }
    }

    /// <summary>
    /// Follows the same separator rule as CalculatorInput.FromXML: an element marked IsSeparator
    /// returns early with ShortName still empty, and CalculatorOutputs then leaves it out.
    /// </summary>
    public void FromXML(XmlNode calculatorOutputNode)
    {
      if (calculatorOutputNode == null) return;
      if (GlobalDefinitions.GetBooleanNodeValue(calculatorOutputNode, "IsSeparator")) return;

      m_shortName = GlobalDefinitions.GetTextNodeValue(calculatorOutputNode, "ShortName");
      m_startDate = GlobalDefinitions.GetDateNodeValue(calculatorOutputNode, "StartDate");
      m_isVisible = GlobalDefinitions.GetBooleanNodeValue(calculatorOutputNode, "IsVisible");
      m_lock = GlobalDefinitions.GetBooleanNodeValue(calculatorOutputNode, "Lock");
      m_isDirty = GlobalDefinitions.GetBooleanNodeValue(calculatorOutputNode, "IsDirty");
      m_isValid = GlobalDefinitions.GetBooleanNodeValue(calculatorOutputNode, "IsValid");
      m_isChanged = GlobalDefinitions.GetBooleanNodeValue(calculatorOutputNode, "IsChanged");
      m_units = GlobalDefinitions.GetTextNodeValue(calculatorOutputNode, "Units");

      XmlNode calculatedValueNode = calculatorOutputNode.SelectSingleNode("CalculatedValue");
      m_calculatedValue.FromXML(calculatedValueNode);
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      // Writes the same fields FromXML reads, in the same order, with the CalculatedValue element
      // last.
      writer.WriteStartElement("CalculatorOutput");
      GlobalDefinitions.WriteXMLElementValue(writer, "ShortName", m_shortName);
      GlobalDefinitions.WriteXMLElementValue(writer, "StartDate", m_startDate);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsVisible", m_isVisible);
      GlobalDefinitions.WriteXMLElementValue(writer, "Lock", m_lock);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsDirty", m_isDirty);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsValid", m_isValid);
      GlobalDefinitions.WriteXMLElementValue(writer, "IsChanged", m_isChanged);
      GlobalDefinitions.WriteXMLElementValue(writer, "Units", m_units);

      m_calculatedValue.ToXML(writer);
      writer.WriteEndElement();
    }
  }

  /// <summary>
  /// Outputs keyed by ShortName, kept in insertion order.
  /// </summary>
  public class CalculatorOutputs : OrderedDictionary
  {
    public void FromXML(XmlNode calculatorOutputsNode)
    {
      if (calculatorOutputsNode == null) return;

      XmlNodeList calculatorOutputNodes = calculatorOutputsNode.SelectNodes("CalculatorOutput");
      foreach (XmlNode calculatorOutputNode in calculatorOutputNodes)
      {
        CalculatorOutput calculatorOutput = new CalculatorOutput();
        calculatorOutput.FromXML(calculatorOutputNode);
        // Outputs with empty names, which on a fresh object includes every separator, are not
        // stored. A repeated ShortName makes Add throw.
        if (calculatorOutput.ShortName != "")
          this.Add(calculatorOutput.ShortName, calculatorOutput);
      }
    }

    public void ToXML(XmlWriter writer)
    {
      if (writer == null) return;

      writer.WriteStartElement("CalculatorOutputs");

      // Insertion order drives write order, so a reload reproduces the same sequence of outputs.
      IDictionaryEnumerator enumerator = this.GetEnumerator();
      while (enumerator.MoveNext())
      {
        CalculatorOutput calculatorOutput = (CalculatorOutput)enumerator.Value;
        calculatorOutput.ToXML(writer);
      }

      writer.WriteEndElement();
    }
  }
}
