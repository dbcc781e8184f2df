/*
 * Turns report text into a grid of cell strings; ResArray, RowCnt and ColCnt stay null and zero
 * until ProcessResults runs, and each call replaces them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
 

namespace TPDomain
{
  public class ReportResults
  {
    private object[,] resArray;
    private int maxRowCnt;
    private int maxColCnt;

    public object[,] ResArray {
      get
      {
        return resArray;
      }
    }

    public int RowCnt {
      get
      {
        return maxRowCnt;
      }
    }

    public int ColCnt
    {
      get
      {
        return maxColCnt;
      }
    }

    public void ProcessResults(string results)
    {
      // XDocument.Parse needs well-formed XML, so markup with unclosed tags throws here; a missing
      // html, body or table element throws on the chained Element calls.
      XDocument xdoc = XDocument.Parse(results);
      XElement source = xdoc.Root;

      IEnumerable<XElement> rows =
        from item in xdoc.Element("html").Element("body").Element("table").Elements("tr")
        select item;

      maxRowCnt = rows.Count();
      if (maxRowCnt < 1)
        throw new Exception("Results for report: " + results + " were not valid");

      // The width comes from the first row only: a later row with more td cells throws
      // IndexOutOfRangeException, while a shorter row leaves nulls in its trailing cells.
      maxColCnt = (from item in rows.First().Elements("td") select item).Count();

      resArray = new object[maxRowCnt, maxColCnt];

      int rowIdx = 0;
      foreach (XElement item in rows)
      {
        IEnumerable<XElement> cols =
         from colItem in item.Elements("td")
         select colItem;

        int colIdx = 0;
        foreach (XElement col in cols)
        {
          resArray[rowIdx, colIdx] = col.Value;
          colIdx++;
        }
        rowIdx++;
      }

    }
  }
}
