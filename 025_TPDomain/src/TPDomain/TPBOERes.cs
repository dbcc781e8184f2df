/*
 * Holds one BOE resource with hours, dollar splits, dates and a Labor, Material or ODC type.
 * GetResourceHeaders supplies column captions, and GetValueByName formats the matching field as
 * display text. SetType maps a free-text type to the enum, and the last method strips
 * "~!~"-delimited prefixes from Name.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace TPDomain
{
  public class TPBOERes
  {
    public const string ResNameStr = "Resource Name";
    public const string ResSDStr = "Start Date";
    public const string ResEDStr = "End Date";
    public const string ResDurationStr = "Duration";
    public const string ResLaborStr = "Labor $";
    public const string ResMaterialStr = "Material $";
    public const string ResODCStr = "ODC $";
    public const string ResLaborHrsStr = "Labor Hrs";

    public enum BoeResType { Labor, Material, ODC }

    public string Name { get; set; }
    public double Hours { get; set; }
    public double Cost { get; set; }

    public TPBOERes.BoeResType Type { get; set; }

    public string Path { get; set; }

    public double PctLab { get; set; }
    public double PctNLab { get; set; }

    public double LabCost { get; set; }
    public double MatCost { get; set; }
    public double OthCost { get; set; }

    public string StartDate { get; set; }
    public string EndDate { get; set; }

    public static List<string> GetResourceHeaders()
    {
      return new List<string> { ResNameStr, ResSDStr, ResEDStr, ResLaborHrsStr, ResMaterialStr, ResODCStr };
    }

    /// <summary>
    /// Values are rounded with Math.Round, which rounds a midpoint to even, then formatted in the
    /// current culture: Hours 1234.5 becomes 1234, shown as "1,234" with N0. Costs use C0 currency
    /// format, Duration is always empty, and "Labor $" is handled here even though it is not in the
    /// header list.
    /// </summary>
    public string GetValueByName(string name)
    {
      string retVal = string.Empty;

      switch (name)
      {
        case ResNameStr:
          retVal = Name;
          break;
        case ResSDStr:
          retVal = StartDate;
          break;
        case ResEDStr:
          retVal = EndDate;
          break;
        case ResDurationStr:
          retVal = "";
          break;
        case ResLaborHrsStr:
          double hrs = Math.Round (this.Hours, 0);
          retVal = hrs.ToString("N0");
            break;
        case ResLaborStr:
          double laborDollars = Math.Round(this.LabCost, 0);
          retVal = laborDollars.ToString("C0");
          break;
        case ResMaterialStr:
          double matDollars = Math.Round (this.MatCost, 0);
          retVal = matDollars.ToString("C0");
          break;
        case ResODCStr:
          retVal = Math.Round(this.OthCost, 0).ToString("C0");
          break;
        default:
          break;
      }
      return retVal;
    }

    /// <summary>
    /// Matching ignores case through ToUpper; null, empty or unrecognized text becomes Labor, and
    /// "Other Cost" maps to ODC.
    /// </summary>
    public void SetType(string typeStr)
    {
      if (string.IsNullOrEmpty(typeStr))
      {
        this.Type = BoeResType.Labor;
        return;
      }


      switch (typeStr.ToUpper())
      {
        case "LABOR":
          this.Type = BoeResType.Labor;
          break;
        case "MATERIAL":
          this.Type = BoeResType.Material;
          break;
        case "OTHER COST":
          this.Type = BoeResType.ODC;
          break;
        default:
          this.Type = BoeResType.Labor;
          break;
      }
    }

    /// <summary>
    /// Keeps only the text after the last "~!~", so "A~!~B~!~Pump" becomes "Pump"; a name without
    /// the delimiter stays as it is, and a null Name throws.
    /// </summary>
    public void FixName()
    {
      string[] splitWord = Regex.Split(this.Name, "~!~");

      if (splitWord.GetLength(0) > 0)
      {
        this.Name = splitWord[splitWord.GetLength(0) - 1];
      }
    }

     
  }
}
