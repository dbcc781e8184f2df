/*
 * Holds one resource's identity, type and four period series (cost, labor and their fiscal forms).
 * It can copy a resource, merge series from another resource, and flatten its fiscal series into
 * delimited pivot rows. The Add methods sum values period by period, while the Assign methods
 * overwrite them. AddChildLaborToTree uses a dictionary shared across calls to total labor per
 * activity, resource name and period.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TPDomain
{
    public class TPResource
    {
        public enum TPResourceType
        {
            UNDEFINED,
            LABOR,
            MATERIAL,
            OTHERCOST
        }

        public Guid COId { get; set; } //parent cost object id

        public Guid ActId { get; set; } //parent activity id

        public Guid ResId { get; set; } //this resources id
        public string Name { get; set; }
        public string DefinitionName { get; set; }
        public string InternalName { get; set; }
        public double EstimatedCost { get; set; }
        public double LaborRequirement { get; set; }
        public string Abrev { get; set; }
        public string Formula { get; set; }
        public TPResourceType Type { get; set; }
        public int Order { get; set; }

        public SortedDictionary<int, double> PeriodCost { get; set; }
        public SortedDictionary<int, double> PeriodLabor { get; set; }
        public SortedDictionary<int, double> PeriodFiscalCost { get; set; }
        public SortedDictionary<int, double> PeriodFiscalLabor { get; set; }

        public TPResource()
        {
            PeriodCost = new SortedDictionary<int, double>();
            PeriodLabor = new SortedDictionary<int, double>();
            PeriodFiscalCost = new SortedDictionary<int, double>();
            PeriodFiscalLabor = new SortedDictionary<int, double>();
        }

        //COPY CTOR
        public TPResource(TPResource inRes)
        {
            COId = inRes.COId;
            ActId = inRes.ActId;
            ResId = Guid.NewGuid();

            Name = inRes.Name;
            EstimatedCost = inRes.EstimatedCost;
            LaborRequirement = inRes.LaborRequirement;
            Type = inRes.Type;
            Order = inRes.Order;

            //set periods
            PeriodCost = new SortedDictionary<int, double>();
            PeriodLabor = new SortedDictionary<int, double>();
            PeriodFiscalCost = new SortedDictionary<int, double>();
            PeriodFiscalLabor = new SortedDictionary<int, double>();

            foreach(KeyValuePair<int, double> kvp in inRes.PeriodCost)
            {
                PeriodCost.Add(kvp.Key, kvp.Value);
            }
            foreach(KeyValuePair<int, double> kvp in inRes.PeriodFiscalCost)
            {
                PeriodFiscalCost.Add(kvp.Key, kvp.Value);
            }
            foreach(KeyValuePair<int, double> kvp in inRes.PeriodLabor)
            {
                PeriodLabor.Add(kvp.Key, kvp.Value);
            }
            foreach(KeyValuePair<int, double> kvp in inRes.PeriodFiscalLabor)
            {
                PeriodFiscalLabor.Add(kvp.Key, kvp.Value);
            }
        }

        /// <summary>
        /// Needs at least four dictionaries, in the order cost, labor, fiscal cost, fiscal labor; a
        /// shorter list throws ArgumentOutOfRangeException. The dictionaries are kept by reference,
        /// not copied, so later edits through either side show in both.
        /// </summary>
        public void FillResourcePeriods(List<SortedDictionary<int, double>> sdList)
        {
            PeriodCost = sdList[0];
            PeriodLabor = sdList[1];
            PeriodFiscalCost = sdList[2];
            PeriodFiscalLabor = sdList[3];
        }

        public void SetResourceType(TPResourceType inType)
        {
            Type = inType;
        }

        /// <summary>
        /// Makes one row per fiscal cost period, with fields joined by "~!~": order, name, type
        /// text, period, fiscal labor, fiscal cost. A period with no labor leaves that field empty:
        /// order 3, Pipe, material, period 2016, cost 500 gives
        /// "3~!~Pipe~!~Material~!~2016~!~~!~500". Periods found only in the labor series produce no
        /// row.
        /// </summary>
        public List<string> GetPivotTableCostData()
        {
            List<string> retList = new List<string>();
            StringBuilder resString;
            foreach(KeyValuePair<int, double> kvp in PeriodFiscalCost)
            {
                resString = new StringBuilder();
                resString.Append(Order);
                resString.Append("~!~");
                resString.Append(Name);
                resString.Append("~!~");
                resString.Append(GetResourceTypeAsString());
                resString.Append("~!~");
                resString.Append(kvp.Key.ToString());
                resString.Append("~!~");
                if(PeriodFiscalLabor.Keys.Contains(kvp.Key))
                {
                    resString.Append(PeriodFiscalLabor[kvp.Key].ToString());
                }
                else
                {
                    resString.Append(string.Empty);
                }
                resString.Append("~!~");
                resString.Append(kvp.Value.ToString());
                retList.Add(resString.ToString());
            }
            return retList;
        }

        /// <summary>
        /// Returns "Undefined" for UNDEFINED and for any value outside the enum.
        /// </summary>
        public string GetResourceTypeAsString()
        {
            string retStr = "Undefined";

            switch (Type)
            {
                case TPResourceType.LABOR:
                    retStr = "Labor";
                    break;
                case TPResourceType.MATERIAL:
                    retStr = "Material";
                    break;
                case TPResourceType.OTHERCOST:
                    retStr = "Other Cost";
                    break;
            }

            return retStr;
        }

        /// <summary>
        /// Adds this resource's fiscal labor into data under "activity~!~resource~!~period" keys,
        /// then replaces each of its own periods with the running total. Example: data already
        /// holding 100 for Build, Pipe, 2016, plus 50 here for 2016, leaves 150 in both places. The
        /// totals are gathered in prodkey first and written afterwards, so PeriodFiscalLabor is not
        /// changed while it is being enumerated.
        /// </summary>
        public void AddChildLaborToTree(string ActName, ref SortedDictionary<string, double> data)
        {
            SortedDictionary<int, double> prodkey = new SortedDictionary<int, double>();
            foreach (KeyValuePair<int, double> kvp in PeriodFiscalLabor)
            {
                string keyName = ActName + "~!~" + Name + "~!~" + kvp.Key.ToString();
                if (data.Keys.Contains(keyName))
                {
                    data[keyName] += kvp.Value;
                }
                else
                {
                    data[keyName] = kvp.Value;
                }
                prodkey[kvp.Key] = data[keyName];
            }
            foreach (KeyValuePair<int, double> kvp in prodkey)
            {
                PeriodFiscalLabor[kvp.Key] = kvp.Value;
            }
        }

        /// <summary>
        /// Sums the other resource's fiscal cost into this one per period. Periods missing here are
        /// added, and periods found only here stay unchanged. Example: {2016:10} plus {2016:5,
        /// 2017:3} gives {2016:15, 2017:3}.
        /// </summary>
        public void AddFiscalCost(TPResource inRes)
        {
            foreach(KeyValuePair<int, double> kvp in inRes.PeriodFiscalCost)
            {
                if(PeriodFiscalCost.Keys.Contains(kvp.Key))
                {
                    PeriodFiscalCost[kvp.Key] += kvp.Value;
                }
                else
                {
                    PeriodFiscalCost[kvp.Key] = kvp.Value;
                }
            }
        }

        /// <summary>
        /// Overwrites matching periods with the other resource's values and adds new ones, without
        /// summing; periods found only here keep their values.
        /// </summary>
        public void AssignFiscalCost(TPResource inRes)
        {
            foreach (KeyValuePair<int, double> kvp in inRes.PeriodFiscalCost)
            {
                if (PeriodFiscalCost.Keys.Contains(kvp.Key))
                {
                    PeriodFiscalCost[kvp.Key] = kvp.Value;
                }
                else
                {
                    PeriodFiscalCost.Add(kvp.Key, kvp.Value);
                }
            }
        }

        /// <summary>
        /// Uses the same per-period summing as AddFiscalCost, on the fiscal labor series.
        /// </summary>
        public void AddFiscalLabor(TPResource inRes)
        {
            foreach(KeyValuePair<int, double> kvp in inRes.PeriodFiscalLabor)
            {
                if(PeriodFiscalLabor.Keys.Contains(kvp.Key))
                {
                    PeriodFiscalLabor[kvp.Key] += kvp.Value;
                }
                else
                {
                    PeriodFiscalLabor[kvp.Key] = kvp.Value;
                }
            }
        }

        /// <summary>
        /// Uses the same overwrite-or-add rule as AssignFiscalCost, on the fiscal labor series.
        /// </summary>
        public void AssignFiscalLabor(TPResource inRes)
        {
            foreach (KeyValuePair<int, double> kvp in inRes.PeriodFiscalLabor)
            {
                if (PeriodFiscalLabor.Keys.Contains(kvp.Key))
                {
                    PeriodFiscalLabor[kvp.Key] = kvp.Value;
                }
                else
                {
                    PeriodFiscalLabor.Add(kvp.Key, kvp.Value);
                }
            }
        }

        /// <summary>
        /// Names the fiscal year that a date falls in, given the month the fiscal year starts. A
        /// fiscal year starting before July is named for the calendar year it starts in; one
        /// starting in July or later is named for the year it ends in. Example: with start month
        /// 10, both November 2015 and March 2016 give 2016; with start month 4, February 2016 gives
        /// 2015. The four branches cover every case, so the result is never left at 0.
        /// </summary>
        private int GetFiscalYear(DateTime dt, int fiscalMonth)
        {
            int m = dt.Month;
            int year = dt.Year;
            int calMonth = 7;
            int fiscalYear = 0;

            if (m >= fiscalMonth && fiscalMonth < calMonth)
                fiscalYear = year;
            else if (m >= fiscalMonth && fiscalMonth >= calMonth)
                fiscalYear = year + 1;
            else if (m < fiscalMonth && fiscalMonth < calMonth)
                fiscalYear = year - 1;
            else if (m < fiscalMonth && fiscalMonth >= calMonth)
                fiscalYear = year;

            return fiscalYear;
        }
    }
}
