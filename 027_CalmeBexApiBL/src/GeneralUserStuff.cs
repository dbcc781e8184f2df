/*
 * Holds a three-level tree of named items read from a form: an SrrTPActivity holds SrrTPResource
 * items, each of which holds SrrResource items, each of which holds SrrResourceAttribute key/value
 * pairs. Totals are summed bottom-up. An SrrResource turns the value under one key into a double,
 * and each level above adds up its children's results, so a key that is missing or a value that
 * isn't numeric counts as zero. Names can also be compared in a form with newlines and spaces
 * removed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TPDomain;

namespace CalmeBexApiBL
{
    public class SrrResourceAttribute
    {
        public string Key { get; set; }
        public object Value { get; set; }
    }

    public class SrrResource
    {
        public string Name { get; set; }
        public List<SrrResourceAttribute> myAttrs { get; private set; }

        public SrrResource()
        {
            myAttrs = new List<SrrResourceAttribute>();
        }

        /// <summary>
        /// Only the first attribute with a matching key is read, even if the key repeats. A null
        /// value, or one whose text doesn't parse as a double, gives 0, because TryParse sets
        /// tempTotal to 0 when it fails.
        /// </summary>
        public double GetTotalByCellName(string cellName)
        {
            double tempTotal = 0;
            object temp = null;
            IEnumerable<SrrResourceAttribute> attrs = myAttrs.Where(z => z.Key == cellName);
            if (attrs.Count() > 0)
                temp = attrs.First().Value;

            if (temp != null)
                double.TryParse(temp.ToString(), out tempTotal);


            return tempTotal;
        }
    }

    public class SrrTPActivity
    {
        public string Name { get; set; }
        public List<SrrTPResource> myRes { get; private set; }

        public SrrTPActivity()
        {
            myRes = new List<SrrTPResource>();
        }

        public double GetTotalByCellName(string cellName)
        {
            double runningTotal = 0;
            foreach (SrrTPResource res in myRes)
            {
                runningTotal += res.GetTotalByCellName(cellName);
            }
            return runningTotal;
        }

        /// <summary>
        /// Removes newlines and spaces, so "Design\n Review" becomes "DesignReview". Name must not
        /// be null, or Replace throws.
        /// </summary>
        public string GetExcelFormOfName()
        {
            string retVal = Name.Replace("\n", "");
            retVal = retVal.Replace(" ", "");
            return retVal;
        }

        /// <summary>
        /// Compares name against the stripped form of each resource name; the argument itself is
        /// not stripped. Returns the first exact match, or null when none matches.
        /// </summary>
        public SrrTPResource GetResByExcelCleanName(string name)
        {
            SrrTPResource res = null;
            IEnumerable<SrrTPResource> myTPRes = myRes.Where(y => y.GetExcelFormOfName() == name);
            if (myTPRes.Count() > 0)
            {
                res = myTPRes.First();
            }
            return res;
        }

        /// <summary>
        /// Differs from GetTotalByCellName, which reads only the first matching attribute per
        /// SrrResource. This sums every attribute with the key, so duplicate keys add up.
        /// </summary>
        public double GetAttributeTotals(string attributeName)
        {
            double retVal = 0;
            foreach (SrrTPResource res in myRes)
            {
                retVal += res.GetAttributeValue(attributeName);
            }
            return retVal;
        }
    }

    public class SrrTPResource
    {
        public string Name { get; set; }
        public List<SrrResource> myRes { get; private set; }

        public SrrTPResource()
        {
            myRes = new List<SrrResource>();
        }

        public double GetTotalByCellName(string cellName)
        {
            double tempTotal = 0;
            foreach (SrrResource res in myRes)
            {
                tempTotal += res.GetTotalByCellName(cellName);
            }
            return tempTotal;
        }

        public string GetExcelFormOfName()
        {
            string retVal = Name.Replace("\n", "");
            retVal = retVal.Replace(" ", "");
            return retVal;
        }

        /// <summary>
        /// Adds every matching attribute across all entries; null or unparsable values add nothing.
        /// For example, values 2, "3.5" and "n/a" under the same key give 5.5.
        /// </summary>
        public double GetAttributeValue(string attrName)
        {
            double retVal = 0;
            foreach(SrrResource s_res in myRes)
            {
                foreach(SrrResourceAttribute sra in s_res.myAttrs)
                {
                    if (sra.Key == attrName)
                    {
                        if (sra.Value != null)
                        {
                            double tempval = 0;
                            if (double.TryParse(sra.Value.ToString(), out tempval))
                                retVal += tempval;

                        }
                        else
                        {
                            retVal += 0;
                        }
                    }
                }
            }
            return retVal;
        }
    }
}
