using System;
using System.Collections.Generic;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// A resource of an activity in the PBS, with its cost spread over months and its mapping onto
    /// WBS elements (keyed by the WBS element's unique id).
    /// </summary>
    public class PBSTreeResource
    {
        /// <summary>
        /// Labor is 0: the mapping sheet takes the labor percentage for type 0 and the non-labor one
        /// for every other type.
        /// </summary>
        public enum PBSTreeResourceType
        {
            Labor,
            Material,
            OtherCost,
            LaborResource,
            MaterialResource,
            OtherResource,
            Undefined
        }

        private IEMVLog log;

        public PBSTreeResource(IEMVLog inLog)
        {
            log = inLog;
            Type = PBSTreeResourceType.Undefined;
            AssignmentElements = new Dictionary<Guid, PbsTreeWbsAssignmentElement>();
            EstimatedCostMonths = new List<double>();
            LaborMonths = new List<double>();
            FiscalMonth = 1;
        }

        public Guid Id { get; set; }
        public string Name { get; set; }
        public string DefinitionName { get; set; }
        public string InternalName { get; set; }
        public double EstimatedCost { get; set; }
        public double LaborRequirement { get; set; }
        public DateTime StartDate { get; set; }
        /// <summary>First month (1-12) of the fiscal year.</summary>
        public int FiscalMonth { get; set; }
        public PBSTreeResourceType Type { get; set; }
        public List<double> EstimatedCostMonths { get; private set; }
        public List<double> LaborMonths { get; private set; }
        public Dictionary<Guid, PbsTreeWbsAssignmentElement> AssignmentElements { get; private set; }

        public bool IsLabor
        {
            get { return Type == PBSTreeResourceType.Labor || Type == PBSTreeResourceType.LaborResource; }
        }

        public void SetResourceType(PBSTreeResourceType type) { Type = type; }
        public void FillEstimatedCostMonths(List<double> months) { EstimatedCostMonths = new List<double>(months); }
        public void FillLaborRateMonths(List<double> months) { LaborMonths = new List<double>(months); }

        public void ClearAssignments() { AssignmentElements.Clear(); }

        /// <summary>The resource's assignments for its context menu: WBS element, percentages, hours.</summary>
        public System.Data.DataTable GetUsageInfo()
        {
            System.Data.DataTable dt = NewUsageTable();
            AddUsageRows(dt);
            return dt;
        }

        internal static System.Data.DataTable NewUsageTable()
        {
            System.Data.DataTable dt = new System.Data.DataTable("Usage");
            dt.Columns.Add("Resource", typeof(string));
            dt.Columns.Add("WBS", typeof(string));
            dt.Columns.Add("Labor %", typeof(double));
            dt.Columns.Add("Non-Labor %", typeof(double));
            dt.Columns.Add("Hours", typeof(double));
            return dt;
        }

        internal void AddUsageRows(System.Data.DataTable dt)
        {
            foreach (var a in AssignmentElements.Values)
                dt.Rows.Add(Name, a.WbsElementName, a.PercentLabor, a.PercentNonLabor, a.HoursSpecified ? a.Hours : LaborRequirement * a.PercentLabor / 100.0);
        }

        /// <summary>One line a WBS element the resource is mapped to: its name and percentage.</summary>
        public List<List<string>> GetResourceContextMenuData()
        {
            List<List<string>> ret = new List<List<string>>();
            foreach (var a in AssignmentElements.Values)
                ret.Add(new List<string> { a.WbsElementName, (IsLabor ? a.PercentLabor : a.PercentNonLabor).ToString("0.##") + "%" });
            return ret;
        }

        /// <summary>
        /// A second assignment to the same WBS element replaces the first.
        /// </summary>
        public void AddAssignment(Guid wbsId, int wbsOrder, PbsTreeWbsAssignmentElement.PbsTreeWbsAssignmentElementType type,
            double percentLabor, double percentNonLabor, bool hoursSpecified, double hours, string wbsName)
        {
            PbsTreeWbsAssignmentElement e = new PbsTreeWbsAssignmentElement();
            e.WbsElementId = wbsId;
            e.WbsElementOrder = wbsOrder;
            e.WbsElementName = wbsName;
            e.AssignmentType = type;
            e.PercentLabor = percentLabor;
            e.PercentNonLabor = percentNonLabor;
            e.HoursSpecified = hoursSpecified;
            e.Hours = hours;
            AssignmentElements[wbsId] = e;
        }

        /// <summary>
        /// Percent of this resource mapped so far (labor or non-labor, after its type).
        /// </summary>
        public double PercentUsed()
        {
            double p = 0.0;
            foreach (var a in AssignmentElements.Values) p += IsLabor ? a.PercentLabor : a.PercentNonLabor;
            return p;
        }

        /// <summary>
        /// The part of this resource's cost, hours and monthly spread that its assignment to the WBS
        /// element carries. Labor resources take the labor percentage (or the hours given), others
        /// the non-labor one.
        /// </summary>
        public CostBucket GetCostDataForWBSElement(Guid wbsId)
        {
            CostBucket cb = new CostBucket();
            PbsTreeWbsAssignmentElement a;
            if (!AssignmentElements.TryGetValue(wbsId, out a)) return cb;
            AddAssignedCost(cb, a);
            return cb;
        }

        internal void AddAssignedCost(CostBucket cb, PbsTreeWbsAssignmentElement a)
        {
            double factor = (IsLabor ? a.PercentLabor : a.PercentNonLabor) / 100.0;
            if (IsLabor)
            {
                cb.LaborCost += EstimatedCost * factor;
                cb.Hours += a.HoursSpecified ? a.Hours : LaborRequirement * factor;
                cb.LaborPercent = a.PercentLabor;
            }
            else
            {
                cb.NonLaborCost += EstimatedCost * factor;
                cb.NonLaborPercent = a.PercentNonLabor;
            }
            if (StartDate > DateTime.MinValue && StartDate < cb.EarliestStartDate) cb.EarliestStartDate = StartDate;
            for (int i = 0; i < EstimatedCostMonths.Count; i++)
            {
                int fy = FiscalYear(i);
                CostBucket.AddTo(IsLabor ? cb.LaborCostOverTime : cb.NonLaborCostOverTime, fy, EstimatedCostMonths[i] * factor);
                if (IsLabor && i < LaborMonths.Count) CostBucket.AddTo(cb.LaborOverTime, fy, LaborMonths[i] * factor);
            }
        }

        /// <summary>
        /// Fiscal year of the n-th month after StartDate; a year that starts in a month after
        /// January is named after the calendar year in which it ends.
        /// </summary>
        public int FiscalYear(int monthIndex)
        {
            DateTime start = StartDate == DateTime.MinValue ? new DateTime(2000, 1, 1) : StartDate;
            DateTime month = start.AddMonths(monthIndex);
            return (FiscalMonth > 1 && month.Month >= FiscalMonth) ? month.Year + 1 : month.Year;
        }
    }
}
