/*
 * Describes one model input as text fields, with header captions in display order and a lookup
 * that returns a field by its caption; numeric values come back rounded for display.
 */
using System;
using System.Collections.Generic;

namespace TPDomain
{
  public class TPBOEInput
  {
    public const string NameStr = "Name";
    public const string DefValStr = "Default Value";
    public const string ValueStr = "Value";
    public const string DescStr = "Description";
    public const string NoteStr = "Note";
    public const string DriverStr = "Driver";
    public const string DataStr = "CER";

    public string Name { get; set; }
    public string DefaultValue { get; set; }
    public string Value { get; set; }
    public string Description { get; set; }
    public string Note { get; set; }
    public string Driver { get; set; }
    public string Data { get; set; }

    public TPBOEInput()
    {

    }


    public static List<string> GetInputHeader()
    {
      return new List<string> { NameStr, DefValStr, ValueStr, DescStr, NoteStr, DriverStr, DataStr };
    }

    /// <summary>
    /// Default Value and Value are rounded for display; the other captions return their raw field,
    /// and an unknown caption gives an empty string.
    /// </summary>
    public string GetValueByName(string name)
    {
      string retVal = string.Empty;

      switch (name)
      {
        case NameStr:
          retVal = Name;
          break;
        case DefValStr:
          retVal = GetValueRounded(DefaultValue);
          break;
        case ValueStr:
          retVal = GetValueRounded(Value);
          break;
        case DescStr:
          retVal = Description;
          break;
        case NoteStr:
          retVal = Note;
          break;
        case DriverStr:
          retVal = Driver;
          break;
        case DataStr:
          retVal = Data;
          break;
      }

      return retVal;
    }

    /// <summary>
    /// Text that parses as a double is rounded to two places and reformatted in the current
    /// culture, so "3.14159" becomes "3.14" and "2.50" becomes "2.5"; unparsable text, including
    /// null, comes back unchanged.
    /// </summary>
    private string GetValueRounded(string val)
    {
      string retVal = val;

      double value = 0.0;
      if (Double.TryParse(val, out value))
      {
        value = Math.Round(value, 2);
        retVal = value.ToString();
      }

      return retVal;
    }

  }
}
