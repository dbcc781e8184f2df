/*
 * Holds a list of TPCatalog entries and answers lookups by catalog name and input name. Most
 * lookups filter the list for catalogs whose Name matches and whose inputExistis reports the
 * input, then hand the call to that catalog. GetCountAllInputs caches its count of distinct input
 * names in allInputsCnt. FillAllInputsList swaps in a new list without clearing that cache. The
 * two column-order methods merge every catalog's inputs by ColId and append the names after the
 * header names that ColumnDef writes into the result list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TPDomain
{
    public class TPCatalogList
    {
        /// <summary>
        /// GetList returns this same reference, so changes a caller makes to that list change this
        /// object.
        /// </summary>
        private List<TPCatalog> cList;
        /// <summary>
        /// A value of zero means the count has not been computed yet.
        /// </summary>
        private int allInputsCnt;

        public TPCatalogList()
        {
            cList = new List<TPCatalog>();
            allInputsCnt = 0;
        }

        public void AddCatalog(TPCatalog cat)
        {
            // The constructor always creates the list, but FillAllInputsList can assign null, and
            // that is the case this check catches.
            if (cList == null)
            {
                throw new Exception("AddCatalog failed because internal catalog list was not instantiated");
            }
            else
            {
                cList.Add(cat);
            }
        }

        public List<TPCatalog> GetList()
        {
            return cList;
        }

        public void FillAllInputsList(List<TPCatalog> data)
        {
            // The reference is stored as given rather than copied, and allInputsCnt keeps any
            // earlier cached count.
            cList = data;
        }

        public bool COContainsInput(string coDefName, string inputName)
        {
            // Returns true only when exactly one catalog matches, so two catalogs with the same
            // name and input give false.
            int num = cList.Where(q => q.Name == coDefName && q.inputExistis(inputName)).Count();
            if (num == 1)
            {
                return true;
            }
            return false;
        }

        public int GetColIdForInput(string coDefName, string inputName)
        {
            var split = cList.Where(q => q.Name == coDefName && q.inputExistis(inputName));
            int retVal = 0;

            // Uses the same exactly-one rule as COContainsInput, so a return of 0 covers both no
            // match and more than one match.
            if (split.Count() == 1)
            {
                var first = split.First();
                if (first != null)
                {
                    retVal = first.GetInputColId(inputName);
                }
            }

            return retVal;
        }

        public string GetDefaultValue(string coDefName, string inputName)
        {
            string retval = string.Empty;
            // First() throws InvalidOperationException when nothing matches, and with several
            // matches the earliest in list order wins.
            TPCatalog first = cList.Where(q => q.Name == coDefName && q.inputExistis(inputName)).First();
            return first.GetDefaultValue(inputName);
        }
        public Guid GetInputId(string coDefName, string inputName)
        {
            string retval = string.Empty;
            // Has the same behaviour as GetDefaultValue: it throws when nothing matches and
            // otherwise uses the first match.
            TPCatalog first = cList.Where(q => q.Name == coDefName && q.inputExistis(inputName)).First();
            return first.GetInputId(inputName);
        }

        public int GetCountAllInputs()
        {
            int retVal = 0;

            // Only a positive cached value is reused, so a list with no inputs is scanned again on
            // every call.
            if (allInputsCnt > 0)
            {
                retVal = allInputsCnt;
            }
            else
            {
                List<string> names = new List<string>();
                foreach (TPCatalog cat in cList)
                {
                    foreach (TPInputDef indef in cat.inputs)
                    {
                        // Each name is counted once across all catalogs, so inputs {A,B} and {B,C}
                        // give 3.
                        if (!names.Contains(indef.Name))
                        {
                            names.Add(indef.Name);
                            retVal += 1;
                        }

                    }
                }
                allInputsCnt = retVal;
            }
            return retVal;
        }

        public List<string> GetInputsByColOrder()
        {
            SortedDictionary<int, string> sorted = new SortedDictionary<int, string>();
            foreach (TPCatalog cat in cList)
            {
                foreach (TPInputDef indef in cat.inputs)
                {
                    // The first input seen for a ColId wins and later ones are dropped.
                    // SortedDictionary enumerates keys in ascending order, so ColIds 7 then 3 come
                    // out as 3, 7.
                    if (!sorted.Keys.Contains(indef.ColId))
                    {
                        sorted.Add(indef.ColId, indef.Name);
                    }
                }
            }

            List<string> retval = new List<string>();
            // The header names are written first, so the input names follow them.
            ColumnDef.GetCOSheetHeaders(ref retval);

            foreach (KeyValuePair<int, string> kvp in sorted)
            {
                retval.Add(kvp.Value);
            }
            return retval;
        }


        public List<string> GetInputsByColOrderForNotes()
        {
            SortedDictionary<int, string> sorted = new SortedDictionary<int, string>();
            foreach (TPCatalog cat in cList)
            {
                foreach (TPInputDef indef in cat.inputs)
                {
                    if (!sorted.Keys.Contains(indef.ColId))
                    {
                        sorted.Add(indef.ColId, indef.Name);
                    }
                }
            }

            List<string> retval = new List<string>();
            // Differs from GetInputsByColOrder only in which header list is written first.
            ColumnDef.GetCOSheetHeadersWithNotes(ref retval);

            foreach (KeyValuePair<int, string> kvp in sorted)
            {
                retval.Add(kvp.Value);
            }
            return retval;
        }

        public bool ContainsCatalog(string catName)
        {
            bool retVal = false;

            if (cList.Where(q => q.Name == catName).Count() > 0)
            {
                retVal = true;
            }

            return retVal;
        }

        public List<string> GetInputsForCatalog(string catName)
        {
            List<string> retVal = new List<string>();

            foreach (TPCatalog cat in cList)
            {
                if (catName == cat.Name)
                {
                    foreach (TPInputDef indef in cat.inputs)
                    {
                        // Unit inputs are left out. If several catalogs share the name, the inputs
                        // of all of them are concatenated.
                        if (!indef.IsUnit)
                        {
                            retVal.Add(indef.Name);
                        }
                    }
                }
            }

            return retVal;
        }

    }
}
