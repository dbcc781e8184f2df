/*
 * Models an activity and its resources for cost roll-ups and pivot output. The Add*ToTree methods
 * merge activities into a dictionary keyed by DefinitionName: the first activity with a key is
 * stored as a copy, and later ones are matched to it resource by resource on Name. AddFiscalCost
 * and AssignFiscalCost merge another activity into this one, adding resources that are missing.
 * GetPivotTableCostData flattens the activity and its resources into "~!~"-delimited lines, and
 * the remaining methods look up or add resources by name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TPDomain
{
  public class TPActivity
  {
    public enum TPActivityType {UNDEFINED, DEVELOPMENT, PRODUCTION, OPERATION_SUPPORT, SYSTEM};

    public Guid COId { get; set; }
    public Guid ActId { get; set; }
    public string Name { get; set; }
    public string DefinitionName { get; set; }
    public string InternalName { get; set; }
    public DateTime StartDate { get; set; }
    public DateTime EndDate { get; set; }
    public List<TPResource> myRes { get; set; }
    public TPActivityType Type { get; set; }
    public int Order { get; set; }

    public TPActivity()
    {
      myRes = new List<TPResource>();
    }

    /// <summary>
    /// Copy used when an activity first enters a roll-up dictionary: it gets a fresh ActId,
    /// InternalName is not copied and stays null, and each resource is rebuilt through new
    /// TPResource(res), so the copy owns its own list.
    /// </summary>
    public TPActivity(TPActivity inAct)
    {
      COId = inAct.COId;
      ActId = System.Guid.NewGuid();
      Name = inAct.Name;
      DefinitionName = inAct.DefinitionName;
      StartDate = inAct.StartDate;
      EndDate = inAct.EndDate;
      Type = inAct.Type;
      Order = inAct.Order;

      myRes = new List<TPResource>();
      foreach (TPResource res in inAct.myRes)
      {
        myRes.Add(new TPResource(res));
      }

    }

    public void SetActivityType(TPActivityType inType)
    {
      Type = inType;
    }

    #region PivotTable Methods
    /// <summary>
    /// Prefixes each resource line with "type~!~order~!~name~!~"; for example, DEVELOPMENT, Order 2
    /// and Name "Design" give "Development~!~2~!~Design~!~" plus the resource's text. An activity
    /// without resources yields an empty list.
    /// </summary>
    public List<string> GetPivotTableCostData()
    {
      StringBuilder aLine = new StringBuilder();

      aLine.Append(GetStringForActivityType());
      aLine.Append("~!~");
      aLine.Append(Order);
      aLine.Append("~!~");
      aLine.Append(Name);
      aLine.Append("~!~");

      List<string> allLines = new List<string>();

      foreach (TPResource res in myRes)
      {
        foreach (string resLine in res.GetPivotTableCostData())
        {
          allLines.Add(aLine.ToString() + resLine);
        }
      }

      return allLines;
    }

    /// <summary>
    /// SYSTEM has no case and falls to the default, so it also maps to "Undefined".
    /// </summary>
    public string GetStringForActivityType()
    {
      string retVal = string.Empty;

      switch (Type)
      {
        case TPActivityType.DEVELOPMENT:
          retVal = "Development";
          break;
        case TPActivityType.PRODUCTION:
          retVal = "Production";
          break;
        case TPActivityType.OPERATION_SUPPORT:
          retVal = "Operation and Support";
          break;
        case TPActivityType.UNDEFINED:
          retVal = "Undefined";
          break;
        default:
          retVal = "Undefined";
          break;
      }

      return retVal;
    }
    #endregion

    #region Activity Costs

    /// <summary>
    /// If the key is new, a copy of this activity is stored. Otherwise each resource of the stored
    /// activity that has exactly one same-named resource here has this cost added into it, and the
    /// running total is then assigned back into this activity's resource. Resources that appear
    /// only here, or that match more than one, are skipped.
    /// </summary>
    public void AddChildCostToTree(string COName, ref SortedDictionary<string, TPActivity> data)
    {
      string key = DefinitionName;
      if (!data.Keys.Contains(key))
        data.Add(key, new TPActivity(this));
      else
      {
        foreach (TPResource res in data[key].myRes)
        {
          IEnumerable<TPResource> exist = myRes.Where(x => x.Name == res.Name);
          if (exist.Count() == 1)
          {
            TPResource aRes = exist.First();
            if (aRes != null)
            {
              res.AddFiscalCost(aRes);

              // This is the added fiscal data for the parent tree top
              aRes.AssignFiscalCost(res);
            }
          }
        }
      }
    }

    /// <summary>
    /// Runs only when DefinitionName matches. A resource with exactly one name match has its cost
    /// and labor added; a resource with no match is copied in and numbered by list size, so a third
    /// resource gets Order 3; two or more matches are ignored.
    /// </summary>
    public void AddFiscalCost(TPActivity inAct)
    {
      if (inAct.DefinitionName != DefinitionName)
        return;

      foreach (TPResource res in inAct.myRes)
      {
        IEnumerable<TPResource> exist = myRes.Where(x => x.Name == res.Name);
        if (exist.Count() == 1)
        {
          TPResource aRes = exist.First();
          if (aRes != null)
          {
            aRes.AddFiscalCost(res);
            aRes.AddFiscalLabor(res);
          }
        }
        else if (exist.Count() == 0)
        {
          myRes.Add(new TPResource(res));
          myRes.Last().Order = myRes.Count();
        }
      }
    }

    /// <summary>
    /// Same matching and appending as AddFiscalCost, but matched resources have their cost and
    /// labor replaced instead of summed.
    /// </summary>
    public void AssignFiscalCost(TPActivity inAct)
    {
      if (inAct.DefinitionName != DefinitionName)
        return;

      foreach (TPResource res in inAct.myRes)
      {
        IEnumerable<TPResource> exist = myRes.Where(x => x.Name == res.Name);
        if (exist.Count() == 1)
        {
          TPResource aRes = exist.First();
          if (aRes != null)
          {
            aRes.AssignFiscalCost(res);
            aRes.AssignFiscalLabor(res);
          }
        }
        else if (exist.Count() == 0)
        {
          myRes.Add(new TPResource(res));
          myRes.Last().Order = myRes.Count();
        }
      }
    }

    #endregion

    #region Activity Labor


    /// <summary>
    /// Labor counterpart of AddChildCostToTree: labor is added into the stored resource, and the
    /// total is assigned back.
    /// </summary>
    public void AddChildLaborToTree(string COName, ref SortedDictionary<string, TPActivity> data)
    {
      string key = DefinitionName;
      if (!data.Keys.Contains(key))
        data.Add(key, new TPActivity(this));
      else
      {
        foreach (TPResource res in data[key].myRes)
        {
          IEnumerable<TPResource> exist = myRes.Where(x => x.Name == res.Name);
          if (exist.Count() == 1)
          {
            TPResource aRes = exist.First();
            if (aRes != null)
            {
              res.AddFiscalLabor(aRes);
              aRes.AssignFiscalLabor(res);
            }
          }
        }
      }
    }


    #endregion

    #region Resource Details

    /// <summary>
    /// Returns the activity Name with one (Name, Abrev, Formula) entry per resource, in list order.
    /// </summary>
    public Tuple<string, List<Tuple<string, string, string>>> GetResFormulaData()
    {
      List<Tuple<string, string, string>> resInfo = new List<Tuple<string, string, string>>();

      foreach (TPResource res in myRes)
      {
        Tuple<string, string, string> aRes = new Tuple<string, string, string>(res.Name, res.Abrev, res.Formula);

        resInfo.Add(aRes);

      }


      return new Tuple<string, List<Tuple<string, string, string>>>(Name, resInfo);
    }
    #endregion

    #region Resource Methods

    /// <summary>
    /// A resource whose Name is already present is dropped silently, so the first one added wins.
    /// </summary>
    public void AddResource(TPResource inRes)
    {

      if (myRes == null)
        myRes = new List<TPResource>();

      if (!myRes.Where(z => z.Name == inRes.Name).Any())
        myRes.Add(inRes);

    }

    /// <summary>
    /// Returns the first resource with that exact name, or null when none matches.
    /// </summary>
    public TPResource GetResourceByName(string resName)
    {
      TPResource retVal = null;

      IEnumerable<TPResource> srchRes = myRes.Where(z => z.Name== resName);

      if (srchRes.Any())
        retVal = srchRes.First();

      return retVal;

    }


    public int GetResCount()
    {
      return myRes.Count();
    }

    /// <summary>
    /// Returns the activity's own list, so changes made by the caller change this activity.
    /// </summary>
    public List<TPResource> GetResourceList()
    {

      return myRes;
    }

    #endregion
  }
}
