/*
 * Groups TPRes entries under an activity: HasData looks for a resource by name and type, and
 * GetUniqueMonths merges the month keys of every resource's Data.
 */
using System.Collections.Generic;
using System.Linq;                    

namespace TPDomain
{
  public class TPAct
  {
    public string Name { get; set; }
    public string Clin { get; set; }
    public List<TPRes> myRes { get; private set; }

    public TPAct()
    {
      myRes = new List<TPRes>();
    }

    public bool HasData(string resName, string resType)
    {
      return myRes.Any(z => z.Name == resName && z.Type == resType);


    }

    public void GetUniqueMonths(ref List<string> months)
    {
      foreach (TPRes res in myRes) 
      {
        foreach (string month in res.Data.Keys)
        {
          // Contains keeps the list unique and in first-seen order; entries already in the
          // caller's list stay.
          if (!months.Contains(month))
            months.Add(month);
        }
      }
    }

  }
}
