using System;
using System.Collections.Generic;
using System.Linq;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Represents a single capability found within a TP build ( A source report )
    /// The instance represents a capability and has all of the possible collected data we wish to look at
    /// </summary>
    public class Capability
    {
        /// <summary>
        /// Name of this capability. Used to match the cost methodology to this object and not really to be confused
        /// with the standardized name property item that likely would be on the same polo fragment
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// All of the programming languages that this capability uses
        /// </summary>
        public List<ProgLang> langs;
        /// <summary>
        /// All of the polo fragment properties the created row does not have a place for.
        /// These property item attributes are instead stored as a list of objects.
        /// </summary>
        public List<CapabilityAttribute> CapAttributes;

        /// <summary>
        /// Set up our properties
        /// </summary>
        public Capability()
        {
            // Both lists start empty, so callers can add to them without null checks.
            langs = new List<ProgLang>();
            CapAttributes = new List<CapabilityAttribute>();
        }

        /// <summary>
        /// We pull a single language by the row it was from on the source report
        /// </summary>
        /// <param name="rowId">Source row on source report</param>
        /// <returns>Single language object</returns>
        public ProgLang GetLangByRowId(int rowId)
        {
            // Returns the first language with that source row, or null when none matches.
            foreach(var lang in langs)
            {
                if (lang.SourceRow == rowId)
                    return lang;
            }
            return null;
        }

        /// <summary>
        /// Reorganizes our capability object data storage into a list that matches the start to the desired headers to export to excel
        /// </summary>
        /// <param name="headers">list of headers with the info on where we want it to appear in the Excel destination</param>
        /// <returns>Data list, but our own object</returns>
        public List<object> GetCapDataList(SortedDictionary<int, string> headers)
        {
            // The first pass adds exactly one entry per header in ascending key order, which lets
            // the second pass write to Key - 1. The keys must therefore run 1, 2, 3 without gaps.
            // For example, keys 1, 2, 4 give three entries, and key 4 then writes to index 3,
            // which throws.
            List<object> HeaderList = new List<object>();

            //Fill cap attributes first
            foreach (KeyValuePair<int, string> kvp in headers)
            {
                // When attribute names are duplicated, the first one added wins.
                IEnumerable<CapabilityAttribute> attrs = CapAttributes.Where(c => c.Name == kvp.Value);
                if (attrs.Count() > 0)
                {
                    if (attrs.First().Value != null)
                        HeaderList.Add(attrs.First().Value);
                    else
                        HeaderList.Add(string.Empty);
                }
                else 
                {
                    //No value in cap attribute. Move on
                    HeaderList.Add(string.Empty);
                }
            }

            foreach (ProgLang plang in langs)
            {
                //Sometimes there will be fragments with no language name
                //and it messes this method up, just skip em
                if (plang.LanguageName == null)
                    continue;

                foreach (KeyValuePair<int,string> kvp in headers)
                {
                    // This is an ordinal, case-sensitive substring test, so the language name may
                    // appear anywhere in the header text.
                    if (kvp.Value.Contains(plang.LanguageName))
                    {
                        // These checks are not exclusive: if one header contains several suffixes,
                        // a later check overwrites the earlier value. A language later in the list
                        // also overwrites an earlier one on the same column.
                        if (kvp.Value.Contains(plang.LanguageName + " New Code"))
                        {
                            // Replaces whatever attribute value or empty string the first pass put
                            // in this column.
                            HeaderList[kvp.Key-1] = plang.NewCode;
                        }

                        if (kvp.Value.Contains(plang.LanguageName + " Deleted Code"))
                        {
                            HeaderList[kvp.Key - 1] = plang.DeletedCode;
                        }

                        if (kvp.Value.Contains(plang.LanguageName + " Modified Code"))
                        {
                            HeaderList[kvp.Key - 1] = plang.ModifiedCode;
                        }

                        if (kvp.Value.Contains(plang.LanguageName + " Unmodified Code"))
                        {
                            HeaderList[kvp.Key - 1] = plang.UnmodifiedCode;
                        }

                        if (kvp.Value.Contains(plang.LanguageName + " Calibrated"))
                        {
                            HeaderList[kvp.Key - 1] = plang.CalibratedInput;
                        }
                    }
                }
            }
            return HeaderList;
        }

        /// <summary>
        /// The 3 below attributes need specific, but relevant values read from the index of 0 once
        /// the entire report is read. The set method does that here and also adds to CapAttributes list
        /// </summary>
        public void SetNameAndStdCapNameFromLangs()
        {
            // Must run after all rows are read, because First throws InvalidOperationException
            // when there are no languages. Each call appends new attributes, and lookups by name
            // keep returning the first ones.
            CapAttributes.Add(new CapabilityAttribute
                                { Name = "Name", Value = langs.First().Name});

            CapAttributes.Add(new CapabilityAttribute
                                { Name = "Standardized Capability Name (Text)", Value = langs.First().StdCapName });

            CapAttributes.Add(new CapabilityAttribute
                                { Name = "Capability Application Type (Text)", Value = langs.First().AppType});
        }

        /// <summary>
        /// Sums up the EstPctTotalEffort properties from the languages to set
        /// a source of truth for how much of the overall capabilities hours this use
        /// </summary>
        public void SetPctOfTotalBuild()
        {
            // An empty language list gives 0. Each call appends another attribute instead of
            // updating the existing one.
            double runningTotal = 0;
            foreach (ProgLang lang in langs)
            {
                runningTotal += lang.EstPctTotalEffort;
            }

            CapAttributes.Add(new CapabilityAttribute
            { Name = "Percent of Total Build (Number)", Value = runningTotal });
        }

        /// <summary>
        /// Data consisitency just in case :)
        /// </summary>
        public void CleanAttritbuteValues()
        {
            // Values that parse as int or double under the current culture are left as they are.
            // Any other value is replaced by its string form, with line feeds removed and the ends
            // trimmed.
            foreach (CapabilityAttribute c in CapAttributes)
            {
                if (c.Value == null)
                    continue;

                int i;
                double d;
                if (!int.TryParse(c.Value.ToString(), out i))
                    if (!double.TryParse(c.Value.ToString(), out d))
                    {
                        c.Value = c.Value.ToString().Replace("\n", "");
                        c.Value = c.Value.ToString().Trim();
                    }
            }
        }

        /// <summary>
        /// Cap attribute values usually need to be read/written during the calibration process by a specific name
        /// </summary>
        /// <param name="attrName">The name of the attribute we are looking for</param>
        /// <returns>The value of the attribute, throws if not found</returns>
        public object GetValueByAttribute(string attrName)
        {
            object ret = null;
            // Uses the first attribute with this exact name. A missing name throws, so a null
            // result means the attribute exists with a null value.
            IEnumerable<CapabilityAttribute> attrs = CapAttributes.Where(y => y.Name == attrName);
            if (attrs.Count() > 0)
            {
                ret = attrs.First().Value;
            }
            else
            {
                throw new Exception(String.Format("Capbablity Attribute: {0} not found in {1}", attrName, Name));
            }
            return ret;
        }

        /// <summary>
        /// Cap attribute values usually need to be read/written during the calibration process by a specific name
        /// </summary>
        /// <param name="attrName">The name of the attribute we are looking for</param>
        /// <param name="val">The value to set the atribute to</param>
        public void SetValueByAttribute(string attrName, object val)
        {
            // Only the first attribute with this name is updated, and a missing name throws
            // instead of adding one.
            IEnumerable<CapabilityAttribute> attrs = CapAttributes.Where(y => y.Name == attrName);
            if (attrs.Count() > 0)
            {
                attrs.First().Value = val;
            }
            else
            {
                throw new Exception(String.Format("Capbablity Attribute: {0} not found in {1}", attrName, Name));
            }
        }

        /// <summary>
        /// Gets the count of unique source code data, summed across the languages
        /// </summary>
        /// <param name="TNew"></param>
        /// <param name="TDel"></param>
        /// <param name="TMod"></param>
        /// <param name="TUnM"></param>
        public void GetLangCounts(out double TNew, out double TDel, out double TMod, out double TUnM)
        {
            // Unlike GetCapDataList, this includes languages without a language name. With no
            // languages, all four totals are 0.
            double tnew = 0;
            double tdel = 0;
            double tmod = 0;
            double tunmod = 0;
            foreach (ProgLang lang in langs)
            {
                tnew += lang.NewCode;
                tdel += lang.DeletedCode;
                tmod += lang.ModifiedCode;
                tunmod += lang.UnmodifiedCode;
            }
            TNew = tnew;
            TDel = tdel;
            TMod = tmod;
            TUnM = tunmod;
        }

    }
}
