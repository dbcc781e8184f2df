/*
 * Holds one BOE activity row: identifiers, cost-object name, inputs, resources and charts.
 * SetWBSInfo splits a "id description" string into CWBS_Id and CWBS_Desc, and ActMatches compares
 * a composite of those fields with Key to find an existing activity. GetActHeaders lists the
 * column captions, and GetValueByName maps each caption to a field, so the two must stay in step.
 * GetTotalCost sums the per-resource dollar fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;                    
using System.Text.RegularExpressions;
using System.Text;

namespace TPDomain
{
  public class TPBOEAct
  {
    public const string Delim = "~!~";

    public const string ClinStr = "CLIN";
    public const string CWBSIdStr = "CWBS Id";
    public const string CWBSDescStr = "CWBS Desc";
    public const string CONameStr = "CO Name";
    public const string ActNameStr = "ActName";
    public const string DescStr = "Description";
    
    public string Name { get; set; }
    public string COName { get; set; }
    public string COOrder { get; set; }
    public string Description { get; set; }

    public List<TPBOERes> myRes { get; set; }

    public string CLIN { get; set; }
    public string CWBS_Id { get; set; }
    public string CWBS_Desc { get; set; }

    /// <summary>
    /// Always derived from the four fields joined by "~!~", for example
    /// "1.2~!~Wing~!~Left~!~Build"; the setter discards whatever is assigned.
    /// </summary>
    public string Key
    {
      get
      {
       
        return CWBS_Id + Delim + CWBS_Desc + Delim + COName + Delim + Name;
      }
      private set { }
    }

    public List <TPBOEInput> inputs { get; private set; }

    public List<ChartData> ChartInfoList { get; set; }


    /// <summary>
    /// CLIN gets a new GUID string on every construction, the given inputs list is stored by
    /// reference, and Description receives a fixed descriptive text.
    /// </summary>
    public TPBOEAct (List <TPBOEInput> inIn)
    {
      this.myRes = new List<TPBOERes>();
      this.CLIN = System.Guid.NewGuid().ToString();
      this.inputs = inIn;
      this.Description = "TruePlanning is a predictive modeling system that translates available business data into meaningful information about the true costs of delivering products and services. This valuable information provides opportunities to manage cost, improve performance, reduce wasted capacity, anticipate the cost of shifts in demand, and ultimately -- to make better decisions.\nThe introduction of TruePlanning, by Contoso Estimating Group, establishes a new paradigm for predictive modeling by applying an understanding of resource consumption and activity - based analysis from an industry-specific perspective to predict the cost of delivering products and services.";
      this.ChartInfoList = new List<ChartData>();
    }

    /// <summary>
    /// Unlike the other constructor, CLIN and Description stay null here.
    /// </summary>
    public TPBOEAct()
    {
      this.myRes = new List<TPBOERes>();
      this.inputs = new List<TPBOEInput>();
      this.ChartInfoList = new List<ChartData>();
    }

    public void SetWBSInfo(string wbsInfo)
    {
       Tuple<string, string> splitWbsInfo = SplitWbsInfo(wbsInfo);

      this.CWBS_Id = splitWbsInfo.Item1;
      this.CWBS_Desc = splitWbsInfo.Item2;

    }

    /// <summary>
    /// Builds the key the same way Key does, after the same split as SetWBSInfo, and compares it
    /// case-sensitively with ordinal equality.
    /// </summary>
    public bool ActMatches(string wbsInfo, string coName, string actName)
    {
      bool wordsMatch = false;

      Tuple<string, string> splitWbsInfo = SplitWbsInfo(wbsInfo);

      string key = splitWbsInfo.Item1 + Delim + splitWbsInfo.Item2 + Delim + coName + Delim + actName;

      if (this.Key == key)
        wordsMatch = true;

      return wordsMatch;
    }

    /// <summary>
    /// An unknown caption yields an empty string rather than null.
    /// </summary>
    public string GetValueByName(string valName)
    {
      string retVal = string.Empty;

      switch (valName)
      {
        case ClinStr:
          retVal = this.CLIN;
          break;
        case CWBSIdStr:
          retVal = this.CWBS_Id;
          break;
        case CWBSDescStr:
          retVal = this.CWBS_Desc;
          break;
        case CONameStr:
          retVal = this.COName;
          break;
        case ActNameStr:
          retVal = this.Name;
          break;
        case DescStr:
          retVal = this.Description;
          break;
        default:
          break;

      }

      return retVal;      
    }

    public static List<string> GetActHeaders()
    {
      return new List<string> { ClinStr, CWBSIdStr, CWBSDescStr, CONameStr, ActNameStr, DescStr };
    }

    /// <summary>
    /// Only LabCost, MatCost and OthCost are summed; Cost and Hours are not included, and an empty
    /// list gives 0.0.
    /// </summary>
    public double GetTotalCost()
    {
      double retCost = 0.0;
      foreach (TPBOERes res in this.myRes)
      {
        retCost = retCost + res.LabCost + res.MatCost + res.OthCost;
      }
      return retCost;
    }

    /// <summary>
    /// Splits on single spaces: the first token is the id and the rest are rejoined with one space,
    /// so "1.2.3 Air Vehicle" gives ("1.2.3", "Air Vehicle"). Empty tokens from repeated spaces are
    /// skipped only while nothing has been appended yet; a leading space gives an empty id, and a
    /// null input throws.
    /// </summary>
    private Tuple<string, string> SplitWbsInfo(string wbsInfo)
    {
      string id = string.Empty;
      string desc = string.Empty;

      string[] splitWord = Regex.Split(wbsInfo, " ");
      id = splitWord[0];

      if (splitWord.GetLength(0) > 1)
      {
        StringBuilder sb = new StringBuilder();

        for (int i = 1; i < splitWord.GetLength(0); i++)
        {
          if (sb.Length > 0)
            sb.Append(" ");

          sb.Append(splitWord[i]);
        }
        desc = sb.ToString();
      }

      return new Tuple<string, string>(id, desc);
    }
  }
}
